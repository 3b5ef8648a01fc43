Imports System.Runtime.InteropServices
Imports System.Runtime.Remoting
Imports System.Windows.Forms
Imports MIDETRA.DTM.FDT.Runtime
Imports MIDETRA.DTM.Global.Tracing
Imports MIDETRA.DTM.Remoting
Imports MIDETRA.DTM.GUI.Interface.Remoting

Namespace Remoting
    '*****************************************************************************
    '** Class representing the data server itself.
    '*****************************************************************************
    <ComVisible(False)> _
    Public Class CDtmRemotingRoot
        Inherits MarshalByRefObject
        Implements IRemoteConnectionPoint

        '*****************************************************************************
        '** Constructor of data server. Associated interface needs to be set.
        '*****************************************************************************
        Public Sub New(ByVal aDtmInterface As CDtmInterface)
            MyBase.New()

            ' The interface is rejected early because every later member dereferences it without a
            ' check.
            If aDtmInterface Is Nothing Then
                Throw New ArgumentNullException("aDtmInterface")
            End If

            m_DtmInterface = aDtmInterface
            ' Only CreateObjRef sets this flag.
            m_bRemotingStarted = False
        End Sub

        '*****************************************************************************
        '** Remoting root connects to the data server.
        '*****************************************************************************
        Private Function GetConnectionPoint() As MIDETRA.DTM.Remoting.CRemoteStub Implements MIDETRA.DTM.Remoting.IRemoteConnectionPoint.GetConnectionPoint
            ' Unless RemoteDataServer is overridden, each call wraps the data server in a new
            ' CRemoteDataServer.
            Return m_DtmInterface.RemoteDataServer
        End Function

        '*****************************************************************************
        '** Construct the client side interface of the data server object.
        '*****************************************************************************
        Public Overrides Function CreateObjRef(ByVal requestedType As Type) As ObjRef
            'We have to make sure that at last one connection point is registered at
            'the remoting service's remoting root. The first connection point detected
            'will release the "DtmRemotingServiceStarted" event.
            If Not m_bRemotingStarted Then
                ' CreateObjRef runs whenever this object is marshaled, so server remoting is
                ' started on the first marshal only. The flag is set after the call, so a start
                ' that throws is tried again on the next marshal.
                m_DtmInterface.StartServerRemoting()
                m_bRemotingStarted = True
            End If

            Return MyBase.CreateObjRef(requestedType)
        End Function

        '*****************************************************************************
        '** Make sure the remoting root has an unlimited lifetime.
        '*****************************************************************************
        Public Overrides Function InitializeLifetimeService() As Object
            ' Returning Nothing gives the remoting lease an infinite lifetime. Without it, the
            ' root would be disconnected once its default lease expired.
            Return Nothing
        End Function

        '*****************************************************************************
        '** Delivery of the about dialog.
        '*****************************************************************************
        Public Sub AboutDialog()
            ' This forwards to the overridable AboutDialog, which does nothing unless a subclass
            ' overrides it.
            m_DtmInterface.AboutDialog()
        End Sub

        '*****************************************************************************
        '** Gets the original data server.
        '*****************************************************************************
        Public ReadOnly Property OriginalDataServer As GUI.Interface.Remoting.IGUIDataServer
            Get
                ' This returns the data server itself, not the stub wrapper handed out by
                ' GetConnectionPoint.
                Return m_DtmInterface.DataServer
            End Get
        End Property

        '**
        '** Gets a reference to the internal method tracer.
        '** 
        Public ReadOnly Property Tracer() As CMethodTracer
            Get
                Return m_DtmInterface.Tracer
            End Get
        End Property

#Region " Private Data "

        Private m_DtmInterface As CDtmInterface
        Private m_bRemotingStarted As Boolean

#End Region


    End Class

    '*****************************************************************************
    '** Class representing the communication channel instanciating the data server.
    '*****************************************************************************
    <ComVisible(False)> _
    Public MustInherit Class CDtmInterface
        Inherits CRTDtmInterface

        '*****************************************************************************
        '** Constructor of data server.
        '*****************************************************************************
        Public Sub New(ByVal aRtContext As CRTContext)
            MyBase.New(aRtContext)
            ' The handler is attached to the whole AppDomain and holds this instance.
            ' ReleaseEnvironment must remove it, or the domain keeps the interface alive and keeps
            ' resolving through it.
            AddHandler System.AppDomain.CurrentDomain.AssemblyResolve, AddressOf Me.AssemblyResolve
            m_RemotingRoot = Nothing
        End Sub

        '*****************************************************************************
        '** Release the environment.
        '*****************************************************************************
        Protected Overrides Sub ReleaseEnvironment()
            ' The base release runs before the handler is removed, so assembly loads during the
            ' base release can still be resolved here.
            MyBase.ReleaseEnvironment()
            ' RemoveHandler matches by target and method, so this detaches the delegate added in
            ' the constructor.
            RemoveHandler System.AppDomain.CurrentDomain.AssemblyResolve, AddressOf Me.AssemblyResolve
        End Sub

        Protected Overrides Function GetRemotingRoot() As MarshalByRefObject
            If m_RemotingRoot Is Nothing Then
                ' The root is created lazily, once per interface. Reusing it keeps its
                ' remoting-started flag, so StartServerRemoting runs at most once per root after a
                ' successful start.
                m_RemotingRoot = New CDtmRemotingRoot(Me)
            End If

            Return m_RemotingRoot
        End Function

        '*****************************************************************************
        '** Loads an assembly that is already in memory
        '*****************************************************************************
        Public Function AssemblyResolve(ByVal sender As Object, ByVal args As ResolveEventArgs) As System.Reflection.Assembly
            ' Lookups use the application path from the XML helpers together with the requested
            ' full assembly name.
            Return Model.PrivateFunctions.CRemoteLoader.AssemblyResolve(Me.RTContext.XmlHelpers.AppPath, args.Name)
        End Function

        '*****************************************************************************
        '** Notify start of remoting.
        '*****************************************************************************
        Public Overridable Sub StartServerRemoting()
            ' This forwards to the shared remoting service. An override that skips this call
            ' leaves the service unstarted.
            CRemoteService.startServerRemoting()
        End Sub

        '*****************************************************************************
        '** Delivery of the about dialog.
        '*****************************************************************************
        Public Overridable Sub AboutDialog()
            'Nothing defined 
        End Sub

        '*****************************************************************************
        '** Helper method to return a remote data server instance.
        '*****************************************************************************
        Public Overridable ReadOnly Property RemoteDataServer() As CRemoteStub
            Get
                ' A new wrapper is built on every read, so two reads never return the same object.
                Return New CRemoteDataServer(DataServer)
            End Get
        End Property
        '*****************************************************************************
        '** Create instance of appropriate IFDTDataServer class.
        '*****************************************************************************
        Public MustOverride ReadOnly Property DataServer() As GUI.Interface.Remoting.IGUIDataServer


#Region " Private Data "

        Private m_RemotingRoot As CDtmRemotingRoot

#End Region

    End Class

    '*****************************************************************************
    '** Class representing the FDT GUI application environment.
    '*****************************************************************************
    <ComVisible(False)> _
    Public Class CRemoteAppEnvironment
        Inherits CRemoteStub
        Implements IGUIAppEnvironment

#Region "Construction, descruction and initialisation"
        '*****************************************************************************
        '** Constructor
        '*****************************************************************************
        Public Sub New(ByVal aAppEnvironment As IGUIAppEnvironment)
            ' There is no null check here. With Nothing, every member below fails with a
            ' NullReferenceException on first use.
            m_AppEnvironment = aAppEnvironment
        End Sub

#End Region


#Region "IGUIAppEnvironment implementation"

        ' Returns the information where the DTM is located.
        Public ReadOnly Property ApplicationPath() As String Implements IGUIAppEnvironment.ApplicationPath
            Get
                Return m_AppEnvironment.ApplicationPath
            End Get
        End Property

		'*****************************************************************************
		'** Gets a configuration value.
		'*****************************************************************************
		Public Function GetConfigValue(ByVal aKey As String, ByVal aDefaultValue As Object) As Object Implements IGUIAppEnvironment.GetConfigValue
			' The default value is handed through unchanged, and the wrapped environment decides
			' when it is returned.
			Return m_AppEnvironment.GetConfigValue(aKey, aDefaultValue)
		End Function

		'*****************************************************************************
		'** Displays a message with to the user.
		'*****************************************************************************
		Public Function DisplayMessage(ByVal aMsgText As String, Optional ByVal aTitle As String = Nothing, Optional ByVal aButtons As MessageBoxButtons = MessageBoxButtons.OK, Optional ByVal aIcon As MessageBoxIcon = MessageBoxIcon.Exclamation, Optional ByVal aDefButton As MessageBoxDefaultButton = MessageBoxDefaultButton.Button1, Optional ByVal aHelpFile As String = Nothing, Optional ByVal aHelpContext As String = Nothing) As DialogResult Implements IGUIAppEnvironment.DisplayMessage
			Return m_AppEnvironment.DisplayMessage(aMsgText, aTitle, aButtons, aIcon, aDefButton, aHelpFile, aHelpContext)
		End Function

		'*****************************************************************************
		'** Logs an error message.
		'*****************************************************************************
		Public Sub LogErrorMessage(ByVal aMsgText As String) Implements IGUIAppEnvironment.LogErrorMessage
			m_AppEnvironment.LogErrorMessage(aMsgText)
		End Sub

        ' Returns true if a private message box should be displayed.
		Public ReadOnly Property PrivateDialogEnabled() As Boolean Implements IGUIAppEnvironment.PrivateDialogEnabled
			Get
				Return m_AppEnvironment.PrivateDialogEnabled
			End Get
		End Property

		Public ReadOnly Property AppropriateGuiLabel() As String Implements IGUIAppEnvironment.AppropriateGuiLabel
			Get
				Return m_AppEnvironment.AppropriateGuiLabel
			End Get
		End Property

		Public Overrides ReadOnly Property DispatchInterface() As Object
			Get
				' This exposes the wrapped environment itself rather than this stub.
				Return m_AppEnvironment
			End Get
		End Property

#End Region


#Region "private data members"
		Private m_AppEnvironment As IGUIAppEnvironment = Nothing

#End Region
	End Class

    '*****************************************************************************
    '** Class representing the FDT application area.
    '*****************************************************************************
    <ComVisible(False)> _
    Public Class CRemoteApplicationArea
        Inherits CRemoteStub
        Implements IGUIApplicationArea

#Region "Construction, descruction and initialisation"
        '*****************************************************************************
        '** Constructor
        '*****************************************************************************
        Public Sub New(ByVal aApplicationArea As IGUIApplicationArea)
            ' The wrapped area is stored unchecked, and every member calls it directly without
            ' caching.
            m_ApplicationArea = aApplicationArea
        End Sub

#End Region


#Region "IGUIApplicationArea implementation"

        '*****************************************************************************
        '** Get the parameter image list.
        '** If a comm dtm returns a non null hashtable, a GUI should display the
        '** parameter values as pictures rather than string according the returned
        '** hashtable. (mostyl in variable editor and plckpoint editor).
        '*****************************************************************************
        Public ReadOnly Property ParameterImageList() As System.Collections.Hashtable Implements IGUIApplicationArea.ParameterImageList
            Get
                Return m_ApplicationArea.ParameterImageList
            End Get
        End Property

        '*****************************************************************************
        '** Get the value image list.
        '** A DTM might supports the display of values as pictures. In this case
        '** the DTM should provide a image list which will used of the GUI to paint
        '** values.
        '*****************************************************************************
        Public ReadOnly Property ValueImageList() As System.Collections.Hashtable Implements IGUIApplicationArea.ValueImageList
            Get
                Return m_ApplicationArea.ValueImageList
            End Get
        End Property

        '*****************************************************************************
        '** Flag to specify if to GUI should display invisible parameters.
        '*****************************************************************************
        Public ReadOnly Property ShowInvisibleParameter() As Boolean Implements IGUIApplicationArea.ShowInvisibleParameter

            Get
                Return m_ApplicationArea.ShowInvisibleParameter
            End Get

        End Property

        Public Overrides ReadOnly Property DispatchInterface() As Object
            Get
                ' This exposes the wrapped area itself rather than this stub.
                Return m_ApplicationArea
            End Get
        End Property

#End Region


#Region "private data members"
        Private m_ApplicationArea As IGUIApplicationArea = Nothing

#End Region
    End Class

    '*****************************************************************************
    '** Class representing the Communicator.
    '*****************************************************************************
    <ComVisible(False)> _
    Public Class CRemoteCommunicator
        Inherits CRemoteStub
        Implements IGUICommunicator

#Region "Construction, descruction and initialisation"
        '*****************************************************************************
        '** Constructor
        '*****************************************************************************
        Public Sub New(ByVal aCommunicator As IGUICommunicator)
            ' The communicator is stored unchecked. Every member reads the wrapped communicator
            ' live, so this stub keeps no state of its own.
            m_Communicator = aCommunicator
        End Sub
#End Region


#Region "IGUICommunicator implementation"

        '*****************************************************************************
        '** Returns the Comm.State of the output set
        '** If is currently not communicating the state is ConnectionStates.consNull
        '*****************************************************************************
        Public ReadOnly Property CommState() As ConnectionStates Implements IGUICommunicator.CommState
            Get
                Return m_Communicator.CommState
            End Get
        End Property

        '*****************************************************************************
        '** Returns if the Commstate is still in progress
        '*****************************************************************************
        Public ReadOnly Property CommunicationInProgressState() As CommunicationInProgressStates Implements IGUICommunicator.CommunicationInProgressState
            Get
                Return m_Communicator.CommunicationInProgressState
            End Get
        End Property

        '*****************************************************************************
        '** Returns true if a dtm currently handles an FDT communication request
        '*****************************************************************************
        Public ReadOnly Property IsFdtCommunication() As Boolean Implements IGUICommunicator.IsFdtCommunication
            Get
                Return m_Communicator.IsFdtCommunication
            End Get
        End Property

        '*****************************************************************************
        '** Returns true if the last communication was disturbed.
        '*****************************************************************************
        Public ReadOnly Property Disturbed() As Boolean Implements IGUICommunicator.Disturbed
            Get
                Return m_Communicator.Disturbed
            End Get
        End Property

        '*****************************************************************************
        '** Must be called by a dtm to set the disturbed state.
        '*****************************************************************************
        Public Sub SetDisturbed(ByVal abValue As Boolean) Implements IGUICommunicator.SetDisturbed
            ' The disturbed state lives in the wrapped communicator, so Disturbed reads back
            ' whatever that communicator keeps.
            m_Communicator.SetDisturbed(abValue)
        End Sub

        Public Function OpenConnection() As Boolean Implements IGUICommunicator.OpenConnection
            Return m_Communicator.OpenConnection()
        End Function

        Public Sub CloseConnection() Implements IGUICommunicator.CloseConnection
            m_Communicator.CloseConnection()
        End Sub

        Public Function EvaluateTransactionResults(ByVal aTransGroup As CRTTransactionGroup) As Model.CommunicationModel.CCommandList.eTransResult Implements IGUICommunicator.EvaluateTransactionResults
            Return m_Communicator.EvaluateTransactionResults(aTransGroup)
        End Function

        Public Overrides ReadOnly Property DispatchInterface() As Object
            Get
                ' This exposes the wrapped communicator itself rather than this stub.
                Return m_Communicator
            End Get
        End Property

#End Region


#Region "private data members"
        Private m_Communicator As IGUICommunicator = Nothing

#End Region
    End Class
End Namespace
