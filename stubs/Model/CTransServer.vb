' Stand-in for the outside assembly MIDETRA.DTM.Model.DataServer: the transaction server base.
Namespace MIDETRA.DTM.Model.DataServer

    ''' <summary>
    ''' Transaction server of the data model. Startup verifies the model, then builds the model
    ''' base and the mirror through the overridable factories of the derived server.
    ''' </summary>
    Public MustInherit Class CTransServer
        Inherits Global.ICS.Libraries.ProcessModel.CProcessTransServer

        Private m_Environment As Global.MIDETRA.DTM.Model.DataModel.CAppEnvironment
        Private m_ModelBase As Global.ICS.Libraries.ProcessModel.CProcessModelBase
        Private m_Mirror As Global.ICS.Libraries.ProcessModel.CProcessMirror
        Private ReadOnly m_ModelBaseCacheSyncObject As New Object

        ''' <summary>
        ''' Communication module of the server, set by CreateCommunicationModule.
        ''' </summary>
        Protected m_ComModule As Global.MIDETRA.DTM.Model.CommunicationModel.CCommunicationModule

        Protected Sub New(ByVal aEnvironment As Global.MIDETRA.DTM.Model.DataModel.CAppEnvironment)
            MyBase.New()
            m_Environment = aEnvironment
        End Sub

        ''' <summary>
        ''' Sub-server copy of a server.
        ''' </summary>
        Protected Sub New(ByVal aServer As CTransServer)
            MyBase.New()
            Throw New NotImplementedException()
        End Sub

#Region " Startup and factories "

        ''' <summary>
        ''' Verifies the model (VerifyModel), then creates the model base (CreateModelBase) and the
        ''' mirror (CreateMirror). Filling the mirror from the device description follows.
        ''' </summary>
        Public Function Startup() As Boolean
            If Not VerifyModel() Then Return False
            m_ModelBase = CreateModelBase()
            m_Mirror = CreateMirror()
            Throw New NotImplementedException()
        End Function

        Protected Overridable Function VerifyModel() As Boolean
            Throw New NotImplementedException()
        End Function

        ''' <summary>
        ''' Checks that the DTM is licensed to run on this system.
        ''' </summary>
        Protected Function VerifyModel(ByVal aType As System.Type, ByVal astrAppPath As String, ByVal astrFormPath As String) As Boolean
            Throw New NotImplementedException()
        End Function

        Protected MustOverride Function CreateModelBase() As Global.ICS.Libraries.ProcessModel.CProcessModelBase

        Protected MustOverride Function CreateMirror() As Global.ICS.Libraries.ProcessModel.CProcessMirror

        Protected MustOverride Function CloneSubServer() As Global.ICS.Libraries.ProcessModel.CProcessTransServer

#End Region

#Region " Model base cache "

        Protected ReadOnly Property ModelBaseCacheSyncObject() As Object
            Get
                Return m_ModelBaseCacheSyncObject
            End Get
        End Property

        Protected Function GetCachedModelBase() As Global.MIDETRA.DTM.Model.DataServer.CModelBase
            Throw New NotImplementedException()
        End Function

        Protected Sub ResetModelBaseCache()
            Throw New NotImplementedException()
        End Sub

#End Region

#Region " Properties "

        Public ReadOnly Property Mirror() As Global.ICS.Libraries.ProcessModel.CProcessMirror
            Get
                Return m_Mirror
            End Get
        End Property

        Public ReadOnly Property EventLog() As Global.ICS.Libraries.EventLog.IEventLog
            Get
                Throw New NotImplementedException()
            End Get
        End Property

        Public ReadOnly Property IsSubServer() As Boolean
            Get
                Throw New NotImplementedException()
            End Get
        End Property

#End Region

#Region " Communication "

        Protected Overridable Function OpenConnection() As Boolean
            Throw New NotImplementedException()
        End Function

        Protected Overridable Sub CloseConnection()
            Throw New NotImplementedException()
        End Sub

        Protected Overridable Function ReadCommandList(ByVal aCommandList As Global.MIDETRA.DTM.Model.CommunicationModel.CAsyncCommandList) As Boolean
            Throw New NotImplementedException()
        End Function

        Protected Overridable Function WriteCommandList(ByVal aCommandList As Global.MIDETRA.DTM.Model.CommunicationModel.CAsyncCommandList) As Boolean
            Throw New NotImplementedException()
        End Function

        Protected Overridable Function CancelExecutingCommandList(ByVal aCommandList As Global.MIDETRA.DTM.Model.CommunicationModel.CAsyncCommandList) As Boolean
            Throw New NotImplementedException()
        End Function

        Protected Overridable Function ExecuteCompleted(ByVal aAsyncCommandList As Global.MIDETRA.DTM.Model.CommunicationModel.CAsyncCommandList, ByVal aResult As Global.MIDETRA.DTM.Model.CommunicationModel.CCommandList.eTransResult) As Boolean
            Throw New NotImplementedException()
        End Function

        Public Function CreateCommunicationModule() As Boolean
            Throw New NotImplementedException()
        End Function

        Public Function StopCommunicationModule() As Boolean
            Throw New NotImplementedException()
        End Function

        Public Function CreateChannelModule() As Boolean
            Throw New NotImplementedException()
        End Function

        Protected Function GetReadValidatedCommandList(ByVal astrInvokeId As String, ByVal astrParameterPath As String, ByVal abComplete As Boolean) As Global.MIDETRA.DTM.Model.CommunicationModel.CAsyncCommandList
            Throw New NotImplementedException()
        End Function

        Protected Function GetWriteValidatedCommandList(ByVal astrInvokeId As String, ByVal astrParameterPath As String, ByVal abComplete As Boolean) As Global.MIDETRA.DTM.Model.CommunicationModel.CAsyncCommandList
            Throw New NotImplementedException()
        End Function

#End Region

#Region " Device provider "

        Protected Overridable Function IDeviceProvider_OnDoTransaction(ByVal aProgress As Global.MIDETRA.DTM.Model.DataModel.CCommunicationProgress) As Boolean
            Throw New NotImplementedException()
        End Function

        Protected Overridable Function IDeviceProvider_OnTransactionDone(ByVal aProgress As Global.MIDETRA.DTM.Model.DataModel.CCommunicationProgress) As Boolean
            Throw New NotImplementedException()
        End Function

        Protected Overridable Sub IDeviceProvider_OnOrderDone(ByVal aOrder As Global.MIDETRA.DTM.Model.DataModel.COrder)
            Throw New NotImplementedException()
        End Sub

#End Region

#Region " Language and texts "

        Public Overridable Function SetLanguage(ByVal anLCID As Integer) As Boolean
            Throw New NotImplementedException()
        End Function

        Public Function GetLanguageText(ByVal astrKey As String) As String
            Throw New NotImplementedException()
        End Function

        Public Function GetAllDictonaryText(ByVal astrKey As String) As String
            Throw New NotImplementedException()
        End Function

        Public Function GetDictionaryTexts(ByVal astrDictionary As String, ByVal astrKeys() As String) As String()
            Throw New NotImplementedException()
        End Function

#End Region

#Region " Sub-servers, validation and GUI registration "

        Public Function StartSubServer(ByVal aCondition As Global.ICS.Libraries.ProcessModel.CSelectConditionSet) As System.Guid
            Throw New NotImplementedException()
        End Function

        Public Function GetSubServer(ByVal aServerId As System.Guid) As Global.ICS.Libraries.ProcessModel.CProcessTransServer
            Throw New NotImplementedException()
        End Function

        Public Sub DoGlobalValidate(ByVal anAction As Global.MIDETRA.DTM.Model.DataModel.CCallContext.eAction)
            Throw New NotImplementedException()
        End Sub

        Public Function RegisterGlobalUpdate(ByVal anContext As Global.MIDETRA.DTM.Model.DataModel.CParameter.eControlingContext, ByVal aTrigger As Global.ICS.Libraries.ProcessModel.CProcessTrigger) As Boolean
            Throw New NotImplementedException()
        End Function

        Public Function DeregisterGlobalUpdate(ByVal anContext As Global.MIDETRA.DTM.Model.DataModel.CParameter.eControlingContext, ByVal aTrigger As Global.ICS.Libraries.ProcessModel.CProcessTrigger) As Boolean
            Throw New NotImplementedException()
        End Function

        Protected Sub OnTerminateGUI()
            Throw New NotImplementedException()
        End Sub

        ''' <summary>
        ''' Sends a GUI event with its parameters to the registered GUIs.
        ''' </summary>
        Public Overloads Function GUIEvent(ByVal aEvent As Global.MIDETRA.DTM.GUI.Interface.Remoting.IGUIObserver.GuiManEventType, ByVal ParamArray aEventParameters() As Object) As Boolean
            Throw New NotImplementedException()
        End Function

        Public Sub Shutdown()
            Throw New NotImplementedException()
        End Sub

#End Region

    End Class

End Namespace
