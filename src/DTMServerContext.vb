Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports ICS.Libraries.Core
Imports ICS.Libraries.ProcessModel
Imports MIDETRA.DTM.DeviceDTM.Business.Remoting
Imports MIDETRA.DTM.Global.Tracing
Imports MIDETRA.DTM.FDT.Runtime
Imports MIDETRA.DTM.GUI.Interface.Remoting

'**
'*	This class provides the standard FDT context, data, and tracing functions.
'**
<ComVisible(False)> _
Public Class CDtmServerContext
    Implements ICloneSource

    '**
    '**	Constructor.
    '**
    Public Sub New(ByVal aRTContext As CRTContext)
        MyBase.New()
        m_RTContext = aRTContext
        ' A primary context builds its data state from the runtime context and wraps the
        ' runtime's own communicator. IsSubServer is False only on this path.
        m_DataState = New CDtmDataState(aRTContext)
        m_DtmCommunicator = New CDtmCommunicator(aRTContext.Communicator)
        m_bIsSubServer = False
        ' Data state changes are re-raised through this context's DataSetChanged, so listeners
        ' subscribe here rather than on the data state.
        AddHandler m_DataState.DataSetChanged, AddressOf OnDataSetChanged
    End Sub

    '**
    '**	Copy constructor for cloning purposes.
    '**
    Public Sub New(aOriginalContext As CDtmServerContext)
        MyBase.New()
        ' The runtime context is shared by reference with the original. Tracer, XML helpers,
        ' dictionary lookups and message display therefore stay common to both.
        m_RTContext = aOriginalContext.m_RTContext
        ' Data state and communicator are new objects built from the original's, so the
        ' clone's event wiring below is separate from the original's. ClientKey is not copied,
        ' so a clone starts with an empty key.
        m_DataState = New CDtmDataState(aOriginalContext.m_DataState)
        m_DtmCommunicator = New CDtmCommunicator(aOriginalContext.m_DtmCommunicator)
        ' Every clone is a sub server, and a clone of a clone is one too.
        m_bIsSubServer = True
        AddHandler m_DataState.DataSetChanged, AddressOf OnDataSetChanged
    End Sub

#Region " ICloneSource implementation "

    Private Function ICloneSource_SelfClone(provider As ICloneProvider) As ICloneSource Implements ICloneSource.SelfClone
        Return New CDtmServerContext(Me)
    End Function

    Private Function ICloneSource_Resume(reEntryPoint As ICloneReEntryPoint, original As ICloneSource, provider As ICloneProvider) As Boolean Implements ICloneSource.Resume
        Return False
    End Function

    Public Event DataSetChanged As EventHandler

    Public Sub OnDataSetChanged(sender As Object, e As EventArgs)
        ' The sender is replaced by this context and a fresh EventArgs is raised, so handlers
        ' never see the data state or its original arguments.
        RaiseEvent DataSetChanged(Me, New EventArgs)
    End Sub
#End Region

#Region " Public Properties "

    '** 
    '** Gets a reference to the FDT runtime context.
    '** 
    Public ReadOnly Property RTContext() As CRTContext
        Get
            Return m_RTContext
        End Get
    End Property

    '**
    '** Gets a value indicating whether the context belongs to the primary DTM server or a sub server.
    '**
    Public ReadOnly Property IsSubServer() As Boolean
        Get
            Return m_bIsSubServer
        End Get
    End Property

    '**
    '** Gets or sets the opaque key indicating the source of the current request.
    '**
    Public Property ClientKey() As String
        Get
            Return m_ClientKey
        End Get
        Set(ByVal Value As String)
            m_ClientKey = Value
        End Set
    End Property

    '**
    '** Get the current dtm state.
    '**
Public ReadOnly Property DtmDataState() As CDtmDataState
Get
Return m_DataState
End Get
End Property

    '**
    '** Gets the communicator responsible to handle FDT communication requests.
    '**
    Public ReadOnly Property DtmCommunicator() As CDtmCommunicator
        Get
            Return m_DtmCommunicator
        End Get
    End Property

    '** 
    '** Gets a reference to the internal method tracer.
    '** 
    Public ReadOnly Property Tracer() As CMethodTracer
        Get
            Return m_RTContext.Tracer
        End Get
    End Property

    '** 
    '** Gets a reference to runtime xml Helper functions
    '** 
    Public ReadOnly Property XmlHelpers() As CRTXmlHelpers
        Get
            Return m_RTContext.XmlHelpers
        End Get
    End Property
#End Region

#Region " Public Methods "

    '**
    '** Gets a localized message from the runtime dictionary.
    '**
    Public Function GetRuntimeDictionaryMessage(ByVal aKey As String) As String
        Return m_RTContext.GetRuntimeDictionaryMessage(aKey)
    End Function

    '**
    '** Log a DTM error message.
    '**
    Public Sub LogErrorMessage(ByVal aMessageText As String)
        m_RTContext.LogErrorMessage(aMessageText)
    End Sub

    '**
    '** Displays a message with to the user.
    '**
    Public Function DisplayMessage(ByVal aMsgText As String, Optional ByVal aTitle As String = Nothing, Optional ByVal aButtons As MessageBoxButtons = MessageBoxButtons.OK, Optional ByVal aIcon As MessageBoxIcon = MessageBoxIcon.Exclamation, Optional ByVal aDefButton As MessageBoxDefaultButton = MessageBoxDefaultButton.Button1, Optional ByVal aHelpFile As String = Nothing, Optional ByVal aHelpContext As String = Nothing) As DialogResult
        Return m_RTContext.DisplayMessage(aMsgText, aTitle, aButtons, aIcon, aDefButton, aHelpFile, aHelpContext)
    End Function

#End Region

#Region " Private Data "

    Private m_RTContext As CRTContext = Nothing
    Private m_DataState As CDtmDataState = Nothing
    Private m_DtmCommunicator As CDtmCommunicator = Nothing
    Private m_bIsSubServer As Boolean = False
    ''' <summary>
    ''' This starts as an empty string rather than Nothing, so callers can compare it without a
    ''' null check.
    ''' </summary>
    Private m_ClientKey As String = String.Empty

#End Region

End Class

'**
'*	This class is used to encapsulate a trigger event.
'**
<ComVisible(False)> _
Public Class CDtmTrigger
    Inherits ICS.Libraries.ProcessModel.CProcessTrigger

    '**
    '**	Constructor.
    '**
    '** \param[in] aTrigger    The encapsulated trigger.
    '**
    Public Sub New(ByVal aTrigger As IGUIObserver)
        ' The trigger id is the observer's InvokeId. Passing Nothing fails here with a
        ' NullReferenceException before anything is stored.
        MyBase.New(aTrigger.InvokeId)
        m_Trigger = aTrigger
    End Sub

    '**
    '**	Copy constructor.
    '**
    '** \param[in] aTrigger    The model object to be cloned.
    '**
    Protected Sub New(ByVal aTrigger As CDtmTrigger)
        MyBase.New(aTrigger)
        ' The copy shares the same observer instance rather than cloning it.
        m_Trigger = aTrigger.m_Trigger
    End Sub

    '**
    '**	Process the event.
    '**
    '** \param[in] aBlockList   A list of all trigger names blocking this event.
    '**
    '** \return    The process result.
    '**
    Protected Overloads Overrides Function Process(ByVal aBlockList As String()) As ICS.Libraries.ProcessModel.CProcessTrigger.eResult
        'Anything to process?
        If (m_Trigger Is Nothing) Then Return CProcessTrigger.eResult.ePASSIVATE

        'Process event
        Try
            ' Any exception from the observer is caught and reported only as eERROR. The
            ' exception itself is neither traced nor rethrown.
            m_Trigger.GUIEvent(IGUIObserver.GuiManEventType.gmeProcessTriggers, Nothing)
        Catch ex As Exception
            Return CProcessTrigger.eResult.eERROR
        End Try

        Return CProcessTrigger.eResult.eSUCCESS
    End Function

    '**
    '**	Clone this instance.
    '**
    '** \param[in] aProvider    The ProcessTrigger provider.
    '**
    '** \return    The cloned instance.
    '**
    Public Overrides Function Clone(ByVal aProvider As ICS.Libraries.Core.ICloneProvider) As ICS.Libraries.ProcessModel.IProcessObject
        ' The provider is not used, and cloning is a plain copy through the protected
        ' constructor.
        Return New CDtmTrigger(Me)
    End Function

#Region " Private Data "

    Private m_Trigger As IGUIObserver = Nothing

#End Region

End Class
