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
        Private m_CachedModelBase As CModelBase
        Private m_EventLog As Global.ICS.Libraries.EventLog.IEventLog
        Private m_bEventLogCreated As Boolean
        Private m_bIsSubServer As Boolean
        Private ReadOnly m_GlobalUpdates As New System.Collections.Generic.List(Of Global.ICS.Libraries.ProcessModel.CProcessTrigger)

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
            m_bIsSubServer = True
            m_Environment = aServer.m_Environment
            m_ModelBase = aServer.m_ModelBase
            m_CachedModelBase = aServer.GetCachedModelBase()
        End Sub

        ''' <summary>
        ''' The data set id of a sub server (StartSubServer).
        ''' </summary>
        Private m_Id As System.Guid = MainServerId

        ''' <summary>
        ''' The server that started this sub server; Nothing for a main server.
        ''' </summary>
        Private m_MainServer As CTransServer

#Region " Startup and factories "

        ''' <summary>
        ''' Verifies the model (VerifyModel), then takes the model base from the cache (built by
        ''' CreateModelBase), creates the mirror (CreateMirror) and fills it from the device
        ''' description. False when the model is refused or the description cannot be opened.
        ''' </summary>
        Public Function Startup() As Boolean
            If Not VerifyModel() Then Return False
            Dim lModelBase As CModelBase = GetCachedModelBase()
            m_ModelBase = lModelBase
            If lModelBase Is Nothing OrElse Not lModelBase.IsOpen Then Return False
            m_Mirror = CreateMirror()
            CType(m_Mirror, CMirror).Load(lModelBase.ModelDatabase)
            Return True
        End Function

        Protected Overridable Function VerifyModel() As Boolean
            Throw New NotImplementedException()
        End Function

        ''' <summary>
        ''' Checks that the DTM is licensed to run on this system. This stands in for the
        ''' licensing check and always refuses: no key is made or accepted.
        ''' </summary>
        Protected Function VerifyModel(ByVal aType As System.Type, ByVal astrAppPath As String, ByVal astrFormPath As String) As Boolean
            Return False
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

        ''' <summary>
        ''' The cached model base; the first call after a reset builds it with CreateModelBase.
        ''' </summary>
        Protected Function GetCachedModelBase() As Global.MIDETRA.DTM.Model.DataServer.CModelBase
            SyncLock m_ModelBaseCacheSyncObject
                If m_CachedModelBase Is Nothing Then m_CachedModelBase = CType(CreateModelBase(), CModelBase)
                Return m_CachedModelBase
            End SyncLock
        End Function

        Protected Sub ResetModelBaseCache()
            SyncLock m_ModelBaseCacheSyncObject
                m_CachedModelBase = Nothing
            End SyncLock
        End Sub

        ''' <summary>
        ''' The texts of the key in the cached model base's dictionary; Nothing when the model
        ''' base is not open or the key is unknown.
        ''' </summary>
        Private Function GetTexts(ByVal astrKey As String) As System.Collections.Generic.List(Of String)
            Dim lModelBase As CModelBase = GetCachedModelBase()
            If lModelBase Is Nothing OrElse Not lModelBase.IsOpen Then Return Nothing
            Return lModelBase.m_Dictionary.GetTexts(astrKey)
        End Function

#End Region

#Region " Properties "

        Public ReadOnly Property Mirror() As Global.ICS.Libraries.ProcessModel.CProcessMirror
            Get
                Return m_Mirror
            End Get
        End Property

        ''' <summary>
        ''' The event log the environment creates (CreateEventLog), made at first use.
        ''' </summary>
        Public ReadOnly Property EventLog() As Global.ICS.Libraries.EventLog.IEventLog
            Get
                If Not m_bEventLogCreated Then
                    m_EventLog = m_Environment.CreateEventLog()
                    m_bEventLogCreated = True
                End If
                Return m_EventLog
            End Get
        End Property

        Friend ReadOnly Property Environment() As Global.MIDETRA.DTM.Model.DataModel.CAppEnvironment
            Get
                Return m_Environment
            End Get
        End Property

        Public ReadOnly Property IsSubServer() As Boolean
            Get
                Return m_bIsSubServer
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

        ''' <summary>
        ''' The executed list goes into the mirror: each command's parameters take its status as
        ''' their error, and after a Succeeded transaction the values read go into the parameters
        ''' (Changed counts them). The order ends, succeeded when the transaction Succeeded and no
        ''' command failed; then IDeviceProvider_OnOrderDone. Returns whether it succeeded.
        ''' </summary>
        Protected Overridable Function ExecuteCompleted(ByVal aAsyncCommandList As Global.MIDETRA.DTM.Model.CommunicationModel.CAsyncCommandList, ByVal aResult As Global.MIDETRA.DTM.Model.CommunicationModel.CCommandList.eTransResult) As Boolean
            Dim lbCommit As Boolean = (aResult = Global.MIDETRA.DTM.Model.CommunicationModel.CCommandList.eTransResult.Succeeded)
            Dim lError As Global.MIDETRA.DTM.Model.CommunicationModel.CCommandStatus = Nothing
            For lIndex As Integer = 0 To aAsyncCommandList.Count - 1
                Dim lCommand As Global.MIDETRA.DTM.Model.CommunicationModel.CCommand = aAsyncCommandList.Me(lIndex)
                If lError Is Nothing AndAlso (lCommand.Status Is Nothing OrElse lCommand.Status.CommunicationStatus <> 0) Then lError = lCommand.Status
                aAsyncCommandList.m_nChanged += lCommand.Complete(lbCommit)
            Next
            aAsyncCommandList.Order.Finish(lbCommit AndAlso lError Is Nothing, If(lError, New Global.MIDETRA.DTM.Model.CommunicationModel.CCommandStatus(0, String.Empty)))
            IDeviceProvider_OnOrderDone(aAsyncCommandList.Order)
            Dim lProgress As Global.MIDETRA.DTM.Model.DataModel.CCommunicationProgress = CType(aAsyncCommandList.Order.Progress, Global.MIDETRA.DTM.Model.DataModel.CCommunicationProgress)
            If lProgress Is m_Starting Then
                m_bEndedWhileStarting = True
            ElseIf m_Transactions.ContainsKey(lProgress) Then
                EndTransaction(lProgress)
            End If
            Return aAsyncCommandList.Order.IsSucceeded()
        End Function

        ''' <summary>
        ''' The command lists of the mirror's running transactions, by their progress.
        ''' </summary>
        Private ReadOnly m_Transactions As New System.Collections.Generic.Dictionary(Of Global.MIDETRA.DTM.Model.DataModel.CCommunicationProgress, Global.MIDETRA.DTM.Model.CommunicationModel.CAsyncCommandList)
        Private m_Starting As Global.MIDETRA.DTM.Model.DataModel.CCommunicationProgress
        Private m_bEndedWhileStarting As Boolean

        ''' <summary>
        ''' Starts a transaction of the mirror: the order's command list for the parameters named
        ''' "Block.Name" goes through IDeviceProvider_OnDoTransaction (a cyclic job's read, once
        ''' accepted there, is run here: the provider opens no connection for it). Its end (ExecuteCompleted,
        ''' also one while it starts) tells the mirror, then IDeviceProvider_OnTransactionDone.
        ''' False without a communication module or when it does not start.
        ''' </summary>
        Friend Function DoTransaction(ByVal aOrder As Global.MIDETRA.DTM.Model.DataModel.COrder, ByVal aNames As System.Collections.Generic.IEnumerable(Of String)) As Boolean
            If m_ComModule Is Nothing Then Return False
            Dim lProgress As Global.MIDETRA.DTM.Model.DataModel.CCommunicationProgress = CType(aOrder.Progress, Global.MIDETRA.DTM.Model.DataModel.CCommunicationProgress)
            m_Transactions(lProgress) = m_ComModule.CreateCommandList(aOrder, aNames)
            aOrder.SetSubmitted()
            m_Starting = lProgress
            m_bEndedWhileStarting = False
            Dim lbStarted As Boolean = IDeviceProvider_OnDoTransaction(lProgress) AndAlso (Not lProgress.IsCyclic OrElse RunCommandList(lProgress))
            m_Starting = Nothing
            If Not lbStarted Then
                m_Transactions.Remove(lProgress)
                Return False
            End If
            If m_bEndedWhileStarting Then EndTransaction(lProgress)
            Return True
        End Function

        Private Sub EndTransaction(ByVal aProgress As Global.MIDETRA.DTM.Model.DataModel.CCommunicationProgress)
            Dim lList As Global.MIDETRA.DTM.Model.CommunicationModel.CAsyncCommandList = m_Transactions(aProgress)
            m_Transactions.Remove(aProgress)
            CType(m_Mirror, CMirror).OnTransactionDone(lList.Order)
            IDeviceProvider_OnTransactionDone(aProgress)
        End Sub

        ''' <summary>
        ''' Cancels the running transaction of the order (CancelExecutingCommandList).
        ''' </summary>
        Friend Function CancelTransaction(ByVal aOrder As Global.MIDETRA.DTM.Model.DataModel.COrder) As Boolean
            Dim lList As Global.MIDETRA.DTM.Model.CommunicationModel.CAsyncCommandList = Nothing
            If Not m_Transactions.TryGetValue(CType(aOrder.Progress, Global.MIDETRA.DTM.Model.DataModel.CCommunicationProgress), lList) Then Return False
            aOrder.Cancel()
            Return CancelExecutingCommandList(lList)
        End Function

        ''' <summary>
        ''' Makes the communication module of the description's commands; False before Startup
        ''' filled the mirror.
        ''' </summary>
        Public Function CreateCommunicationModule() As Boolean
            If m_Mirror Is Nothing Then Return False
            m_ComModule = New Global.MIDETRA.DTM.Model.CommunicationModel.CCommunicationModule(CType(m_Mirror, CMirror))
            Return True
        End Function

        Public Function StopCommunicationModule() As Boolean
            m_ComModule = Nothing
            Return True
        End Function

        ''' <summary>
        ''' The channel module works on the opened description: True once Startup has opened
        ''' the model base. The channels themselves come from the concrete DTM.
        ''' </summary>
        Public Function CreateChannelModule() As Boolean
            Dim lModelBase As CModelBase = TryCast(m_ModelBase, CModelBase)
            Return lModelBase IsNot Nothing AndAlso lModelBase.IsOpen
        End Function

        ''' <summary>
        ''' The command list of a read order of the whole data set (abComplete, empty path);
        ''' Nothing without a communication module.
        ''' </summary>
        Protected Function GetReadValidatedCommandList(ByVal astrInvokeId As String, ByVal astrParameterPath As String, ByVal abComplete As Boolean) As Global.MIDETRA.DTM.Model.CommunicationModel.CAsyncCommandList
            If Not abComplete OrElse astrParameterPath <> String.Empty Then Throw New NotImplementedException()
            If m_ComModule Is Nothing Then Return Nothing
            Return m_ComModule.CreateCommandList(New Global.MIDETRA.DTM.Model.DataModel.COrder(False, True, astrInvokeId))
        End Function

        ''' <summary>
        ''' As for a read; the parameters are validated first, and a modified value found
        ''' invalid refuses the list (Nothing).
        ''' </summary>
        Protected Function GetWriteValidatedCommandList(ByVal astrInvokeId As String, ByVal astrParameterPath As String, ByVal abComplete As Boolean) As Global.MIDETRA.DTM.Model.CommunicationModel.CAsyncCommandList
            If Not abComplete OrElse astrParameterPath <> String.Empty Then Throw New NotImplementedException()
            CType(m_Mirror, CMirror).ValidateAll()
            If m_ComModule Is Nothing OrElse CType(m_Mirror, CMirror).IsInvalidModified(True) Then Return Nothing
            Return m_ComModule.CreateCommandList(New Global.MIDETRA.DTM.Model.DataModel.COrder(True, True, astrInvokeId))
        End Function

#End Region

#Region " Device provider "

        ''' <summary>
        ''' Runs the transaction's command list (RunCommandList); a read of a cyclic job is only
        ''' accepted here, DoTransaction runs it.
        ''' </summary>
        Protected Overridable Function IDeviceProvider_OnDoTransaction(ByVal aProgress As Global.MIDETRA.DTM.Model.DataModel.CCommunicationProgress) As Boolean
            If aProgress.IsCyclic Then Return True
            Return RunCommandList(aProgress)
        End Function

        ''' <summary>
        ''' ReadCommandList for a read order, WriteCommandList for a write order.
        ''' </summary>
        Private Function RunCommandList(ByVal aProgress As Global.MIDETRA.DTM.Model.DataModel.CCommunicationProgress) As Boolean
            Dim lList As Global.MIDETRA.DTM.Model.CommunicationModel.CAsyncCommandList = m_Transactions(aProgress)
            lList.Order.SetWaitProcessed()
            If lList.Order.IsWrite Then Return WriteCommandList(lList)
            Return ReadCommandList(lList)
        End Function

        Protected Overridable Function IDeviceProvider_OnTransactionDone(ByVal aProgress As Global.MIDETRA.DTM.Model.DataModel.CCommunicationProgress) As Boolean
            Return True
        End Function

        Protected Overridable Sub IDeviceProvider_OnOrderDone(ByVal aOrder As Global.MIDETRA.DTM.Model.DataModel.COrder)
            Throw New NotImplementedException()
        End Sub

#End Region

#Region " Language and texts "

        ''' <summary>
        ''' The texts follow the model base, which the derived server builds for its current
        ''' language (CreateModelBase) after resetting the cache. True when that model base is
        ''' open.
        ''' </summary>
        Public Overridable Function SetLanguage(ByVal anLCID As Integer) As Boolean
            Dim lModelBase As CModelBase = GetCachedModelBase()
            Return lModelBase IsNot Nothing AndAlso lModelBase.IsOpen
        End Function

        ''' <summary>
        ''' The (first) text of the key in the current language; the key itself when unknown.
        ''' </summary>
        Public Function GetLanguageText(ByVal astrKey As String) As String
            Dim lTexts As System.Collections.Generic.List(Of String) = GetTexts(astrKey)
            If lTexts Is Nothing Then Return astrKey
            Return lTexts(0)
        End Function

        ''' <summary>
        ''' All texts of a multi-text key in the current language, one per line; empty when
        ''' unknown. Read through the model base cache, so it works before the mirror exists.
        ''' </summary>
        Public Function GetAllDictonaryText(ByVal astrKey As String) As String
            Dim lTexts As System.Collections.Generic.List(Of String) = GetTexts(astrKey)
            If lTexts Is Nothing Then Return String.Empty
            Return String.Join(System.Environment.NewLine, lTexts.ToArray())
        End Function

        ''' <summary>
        ''' The (first) text of each key in the dictionary of the named language (three-letter
        ''' code, e.g. "DEU"), or of the current language when no name is given; the key itself
        ''' when the dictionary does not hold it.
        ''' </summary>
        Public Function GetDictionaryTexts(ByVal astrDictionary As String, ByVal astrKeys() As String) As String()
            Dim lModelBase As CModelBase = GetCachedModelBase()
            Dim lDictionary As Global.ICS.Libraries.Core.CLanguageTable = Nothing
            If lModelBase IsNot Nothing AndAlso lModelBase.IsOpen Then
                lDictionary = lModelBase.m_Dictionary
                If Not String.IsNullOrEmpty(astrDictionary) Then lDictionary = lModelBase.ModelDatabase.CreateSpecificDictionary(astrDictionary)
            End If
            Dim lResult(astrKeys.Length - 1) As String
            For lIndex As Integer = 0 To astrKeys.Length - 1
                Dim lTexts As System.Collections.Generic.List(Of String) = Nothing
                If lDictionary IsNot Nothing Then lTexts = lDictionary.GetTexts(astrKeys(lIndex))
                lResult(lIndex) = If(lTexts Is Nothing, astrKeys(lIndex), lTexts(0))
            Next
            Return lResult
        End Function

#End Region

#Region " Sub-servers, validation and GUI registration "

        ''' <summary>
        ''' Starts a sub server with a data set of its own: the derived server's CloneSubServer,
        ''' whose mirror is the mirror's Clone, filled with clones of the blocks; with a
        ''' communication module when this server has one. Returns its id.
        ''' </summary>
        Public Function StartSubServer(ByVal aCondition As Global.ICS.Libraries.ProcessModel.CSelectConditionSet) As System.Guid
            Dim lSubServer As CTransServer = CType(CloneSubServer(), CTransServer)
            Dim lProvider As New Global.ICS.Libraries.Core.CCloneProvider()
            lSubServer.m_Mirror = CType(m_Mirror, CMirror).Clone(lSubServer, lProvider)
            CType(lSubServer.m_Mirror, CMirror).CloneContent(CType(m_Mirror, CMirror), lProvider)
            If m_ComModule IsNot Nothing Then lSubServer.CreateCommunicationModule()
            lSubServer.m_Id = System.Guid.NewGuid()
            lSubServer.m_MainServer = Me
            m_SubServers.Add(lSubServer)
            Return lSubServer.m_Id
        End Function

        ''' <summary>
        ''' MainServerId gives this server, the id of a started sub server that one; any other id
        ''' gives Nothing.
        ''' </summary>
        Public Function GetSubServer(ByVal aServerId As System.Guid) As Global.ICS.Libraries.ProcessModel.CProcessTransServer
            If aServerId = MainServerId Then Return Me
            Return m_SubServers.Find(Function(aSubServer) CType(aSubServer, CTransServer).m_Id = aServerId)
        End Function

        ''' <summary>
        ''' Validates every parameter of the mirror against its range.
        ''' </summary>
        Public Sub DoGlobalValidate(ByVal anAction As Global.MIDETRA.DTM.Model.DataModel.CCallContext.eAction)
            CType(m_Mirror, CMirror).ValidateAll()
        End Sub

        ''' <summary>
        ''' Keeps the trigger, once per id; every parameter change of the mirror processes it.
        ''' </summary>
        Public Function RegisterGlobalUpdate(ByVal anContext As Global.MIDETRA.DTM.Model.DataModel.CParameter.eControlingContext, ByVal aTrigger As Global.ICS.Libraries.ProcessModel.CProcessTrigger) As Boolean
            If m_GlobalUpdates.Exists(Function(aRegistered) aRegistered.Id = aTrigger.Id) Then Return False
            m_GlobalUpdates.Add(aTrigger)
            Return True
        End Function

        ''' <summary>
        ''' Drops the trigger with the same id; False when there is none.
        ''' </summary>
        Public Function DeregisterGlobalUpdate(ByVal anContext As Global.MIDETRA.DTM.Model.DataModel.CParameter.eControlingContext, ByVal aTrigger As Global.ICS.Libraries.ProcessModel.CProcessTrigger) As Boolean
            Dim lnIndex As Integer = m_GlobalUpdates.FindIndex(Function(aRegistered) aRegistered.Id = aTrigger.Id)
            If lnIndex < 0 Then Return False
            m_GlobalUpdates.RemoveAt(lnIndex)
            Return True
        End Function

        Friend Sub ProcessGlobalUpdates()
            For Each lTrigger As Global.ICS.Libraries.ProcessModel.CProcessTrigger In m_GlobalUpdates.ToArray()
                lTrigger.DoProcess()
            Next
        End Sub

        ''' <summary>
        ''' The GUI of this server ends: a sub server is stopped (its main server lets it go, its
        ''' cyclic jobs end, its running transactions are canceled and it sends no further request);
        ''' the main server serves the other GUIs on.
        ''' </summary>
        Protected Sub OnTerminateGUI()
            If m_MainServer Is Nothing Then Return
            m_MainServer.m_SubServers.Remove(Me)
            CType(m_Mirror, CMirror).StopAllReadGroupCyclic()
            For Each lList As Global.MIDETRA.DTM.Model.CommunicationModel.CAsyncCommandList In New System.Collections.Generic.List(Of Global.MIDETRA.DTM.Model.CommunicationModel.CAsyncCommandList)(m_Transactions.Values)
                CancelTransaction(lList.Order)
            Next
            StopCommunicationModule()
        End Sub

        ''' <summary>
        ''' Sends a GUI event with its parameters to the registered GUIs.
        ''' </summary>
        Public Overloads Function GUIEvent(ByVal aEvent As Global.MIDETRA.DTM.GUI.Interface.Remoting.IGUIObserver.GuiManEventType, ByVal ParamArray aEventParameters() As Object) As Boolean
            ' The derived server reaches its GUIs with GUIEvent(event, parameter); the parameters
            ' go there as one array.
            Dim lMethod As System.Reflection.MethodInfo = Me.GetType().GetMethod("GUIEvent", New System.Type() {GetType(Global.MIDETRA.DTM.GUI.Interface.Remoting.IGUIObserver.GuiManEventType), GetType(Object)})
            If lMethod Is Nothing Then Return False
            Return CBool(lMethod.Invoke(Me, New Object() {aEvent, aEventParameters}))
        End Function

        ''' <summary>
        ''' Ends the server: the model base and the mirror are released.
        ''' </summary>
        Public Sub Shutdown()
            ResetModelBaseCache()
            m_ModelBase = Nothing
            m_Mirror = Nothing
        End Sub

#End Region

    End Class

End Namespace
