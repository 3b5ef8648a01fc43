' Business layer of a device DTM: it keeps the data model inside the runtime context, builds its
' collaborators through overridable factory methods, and turns FDT runtime events into GUI
' observer notifications and data server actions. The constructor wires the communication sink and
' the container interface. Create must then build the data model and the function manager before
' InitBusiness runs, because InitBusiness, DataServer and DtmEvent read the main data server from
' the model without checking it first. IDtm_SetCommunication matches the frame's supported
' protocols against the device bus categories to build a protocol object, which stays in m_CommObj
' until IDtm_ReleaseCommunication clears it. UpdateLoadedDataSet fills missing main parameter
' entries when a data set arrives with an empty format id.
Option Explicit On
Option Strict On

Imports System
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Reflection

Imports ICS.Libraries.Core
Imports ICS.Libraries.ProcessModel

Imports MIDETRA.DTM.GUI.Interface.Remoting
Imports Jigfdt.Fdt100

Imports MIDETRA.DTM.FDT.Runtime
Imports MIDETRA.DTM.Global.Tracing
Imports MIDETRA.DTM.Model.PrivateFunctions
Imports MIDETRA.DTM.Model.DataModel



''' <summary>
''' The Business part of the device DTM
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public MustInherit Class CDeviceDtm
    Inherits CDtmBusiness
    ''' <summary>
    ''' Protocol object built by IDtm_SetCommunication. While it is not Nothing, a further
    ''' SetCommunication call returns False without changing anything. It is reset to Nothing on
    ''' each failure after it is created and on a successful release.
    ''' </summary>
    Private m_CommObj As MIDETRA.DTM.FDT.Runtime.Comm.CRTCommProtocol

    ''' <summary>
    ''' The base constructor runs first so that RTContext is available. The sink and container come
    ''' from overridable factories, so a derived override runs here before the derived constructor
    ''' body has run.
    ''' </summary>
    Public Sub New(ByVal aRtContext As CDtmContext, ByVal aInstallationPath As String, ByVal abSuppressModelVerify As Boolean)
        MyBase.New(aRtContext, aInstallationPath)

        RTContext.Communicator.CommunicationSink = CreateFdtCommunicationInterface(RTContext)
        RTContext.FDTContainer = CreateFdtContainerInterface(RTContext)
        RTContext.SuppressModelVerify = abSuppressModelVerify
    End Sub

    ''' <summary>
    ''' Same as the full constructor, with model verification not suppressed.
    ''' </summary>
    Public Sub New(ByVal aRtContext As CDtmContext, ByVal aInstallationPath As String)
        Me.New(aRtContext, aInstallationPath, False)
    End Sub

    ''' <summary>
    ''' When the current model raises DataModelRecreated with a replacement, assigning through the
    ''' property moves the persistence registration and this handler to the new instance.
    ''' </summary>
    Private Sub OnDataModelRecreated(ByVal aNewDataModel As CDtmDataModel)
        Me.DataModel = aNewDataModel
    End Sub

    ''' <summary>
    ''' The storage is RTContext.DataModel, cast to CDtmDataModel. The setter makes sure that only
    ''' the model currently held is registered with the data state and subscribed to recreation
    ''' events.
    ''' </summary>
    Private Property DataModel() As CDtmDataModel
        Get
            Return CType(RTContext.DataModel, CDtmDataModel)
        End Get
        Set(ByVal Value As CDtmDataModel)
            ' The old model is detached first, so it no longer persists with the data state and no
            ' longer calls back here. Assigning the same instance again unregisters it and then
            ' registers it again.
            If (Not Me.DataModel Is Nothing) Then
                RemoveHandler Me.DataModel.DataModelRecreated, AddressOf Me.OnDataModelRecreated
                RTContext.DtmDataState.UnregisterPersistObject(Me.DataModel)
            End If
            RTContext.DataModel = Value
            If (Not Value Is Nothing) Then
                ' The model is registered with the persistence state under its type's full name.
                RTContext.DtmDataState.RegisterPersistObject(Value, Value.GetType.FullName, Nothing, Nothing)
                AddHandler Value.DataModelRecreated, AddressOf Me.OnDataModelRecreated
            End If
        End Set
    End Property

    ''' <summary>
    ''' Create the dtm data model
    ''' </summary>
    Protected Overridable Function CreateDataModel(ByVal aRtContext As CRTContext) As CDtmDataModel
        Return New CDtmDataModel(aRtContext)
    End Function

    ''' <summary>
    ''' Called by Create after the data model is in the context. Subclasses override these factories
    ''' to supply derived types.
    ''' </summary>
    Protected Overridable Function CreateFunctionMan(ByVal aRtContext As CRTContext) As CDtmFunctionMan
        Return New CDtmFunctionMan(aRtContext)
    End Function

    ''' <summary>
    ''' Create Business Server
    ''' </summary>
    Protected Overridable Function CreateServer(ByVal aRtContext As CRTContext) As CDtmServer
        ' The server built here is handed to DataModel.Create in Create.
        Return New CDtmServer(aRtContext)
    End Function

    Protected Overridable Function CreateFdtContainerInterface(ByVal aRtContext As CRTContext) As CDtmFdtContainerInterface
        Return New CDtmFdtContainerInterface(aRtContext)
    End Function

    Protected Overridable Function CreateFdtCommunicationInterface(ByVal aRtContext As CRTContext) As CDtmFdtCommunicationInterface
        Return New CDtmFdtCommunicationInterface(aRtContext)
    End Function

    ''' <summary>
    ''' The default reaction asks the function manager to process a function change. Subclasses may
    ''' add to or replace this.
    ''' </summary>
    Protected Overridable Sub OnDefaultFunctionIDChanged()
        RTContext.FunctionMan.OnFunctionChanged()
    End Sub

    ''' <summary>
    ''' Compares the stored default function parameter with the function manager's current default,
    ''' and raises OnDefaultFunctionIDChanged only when they differ. It returns silently when the
    ''' parameter cannot be reached (no model, server or mirror).
    ''' </summary>
    Protected Sub UpdateDefaultFunction()
        Dim Parameter As CDtmParameter
        Dim DefaultFunctionID As String

        Parameter = GetInstanceParameter("_MAIN.DTM_DEFAULT_FUNCTION")
        If (Parameter Is Nothing) Then
            Exit Sub
        End If
        DefaultFunctionID = Parameter.Value.ToString
        If (DefaultFunctionID <> RTContext.FunctionMan.DtmFunctions.DefaultFunctionID) Then OnDefaultFunctionIDChanged()
    End Sub

    ''' <summary>
    ''' A non-empty id is written into the parameter. An empty id keeps the parameter's value and
    ''' only resynchronizes. Example: with "" passed, a parameter holding A and a manager holding B,
    ''' the change notification fires.
    ''' </summary>
    Protected Sub SetDefaultFunction(ByVal aDefaultFunctionId As String)
        Dim Parameter As CDtmParameter

        Parameter = GetInstanceParameter("_MAIN.DTM_DEFAULT_FUNCTION")
        If (Parameter Is Nothing) Then
            Exit Sub
        End If
        If (aDefaultFunctionId <> String.Empty) Then
            Parameter.ValueFromString(aDefaultFunctionId)
        Else
            aDefaultFunctionId = Parameter.Value.ToString
        End If

        If (aDefaultFunctionId <> RTContext.FunctionMan.DtmFunctions.DefaultFunctionID) Then OnDefaultFunctionIDChanged()
    End Sub

    ''' <summary>
    ''' Walks the chain model, main server, mirror, and returns Nothing at the first missing link,
    ''' so callers need only one null check.
    ''' </summary>
    Protected Function GetInstanceParameter(ByVal aName As String) As CDtmParameter
        Dim DataServer As CDtmServer
        Dim Mirror As CDtmMirror

        If (Me.DataModel Is Nothing) Then Return Nothing
        DataServer = Me.DataModel.GetDataServer(CProcessTransServer.MainServerId)
        If (DataServer Is Nothing) Then Return Nothing
        Mirror = DataServer.DtmMirror
        If (Mirror Is Nothing) Then Return Nothing
        Return CType(Mirror.GetParameter(aName), CDtmParameter)

    End Function

    ''' <summary>
    ''' Follows the same chain as GetInstanceParameter but returns String.Empty instead of Nothing.
    ''' </summary>
    Protected Function GetAllDictionaryText(ByVal akey As String) As String
        Dim DataServer As CDtmServer

        If (Me.DataModel Is Nothing) Then Return String.Empty
        DataServer = Me.DataModel.GetDataServer(CProcessTransServer.MainServerId)
        If (DataServer Is Nothing) Then Return String.Empty
        Return DataServer.GetAllDictonaryText(akey)

    End Function

    ''' <summary>
    ''' Create the data model, create the data server and create the FDT function manager
    ''' </summary>
    Public Function Create() As Boolean
        Dim Success As Boolean

        Success = True
        ' The model is assigned through the property, so it is registered for persistence and
        ' recreation before its own Create runs.
        Me.DataModel = Me.CreateDataModel(RTContext)
        If (Me.DataModel.Create(Me.CreateServer(RTContext)) = False) Then
            Success = False
        End If

        ' The function manager is created even when model creation failed. That failure only shows
        ' in the trace and the return value.
        RTContext.FunctionMan = Me.CreateFunctionMan(RTContext)
        If (Not Success) Then
            Tracer.ReportMessage("Fatal error: data model creation failed", ITracer.RTSeverity.rtFatalErr)
        End If
        Return Success
    End Function

    ''' <summary>
    ''' There is no null check on the model, so this property relies on Create having run.
    ''' </summary>
    Public Overrides ReadOnly Property DataServer() As IGUIDataServer
        Get
            Return Me.DataModel.GetDataServer(CProcessTransServer.MainServerId)
        End Get
    End Property

    Public Overrides Function ProhibitKeyOperation(ByVal aOperationKey As RTKeyOperation) As Boolean
        Select Case (aOperationKey)
            Case RTKeyOperation.UpDownLoad
        End Select
        Return False
    End Function

    ''' <summary>
    ''' Initializes the base, then passes the instance info and the GUI observer to the data server
    ''' </summary>
    ''' <returns>True if function was correct executed otherwise false</returns>
    Protected Overrides Function InitBusiness() As Boolean
        Dim DataServer As CDtmServer
        Dim Mirror As CDtmMirror

        'Intialize the base (declare the module list, ....
        'Done here, to ensure that the FDT communication interface is immediately operational
        If Not MyBase.InitBusiness Then Return False

        'Post instance settings to the process cell
        DataServer = Me.DataModel.GetDataServer(CProcessTransServer.MainServerId)
        ' Without the main server, initialization fails. The mirror is optional and only receives
        ' the system tag and device name when it exists.
        If (DataServer Is Nothing) Then Return False
        Mirror = DataServer.DtmMirror
        If (Mirror IsNot Nothing) Then Mirror.SetInstanceInfo(RTContext.SystemTag, RTContext.DtmDeviceInfo.DeviceName)
        ' The observer is given to the server before RestoreData is raised, so the GUIs reload
        ' through an already connected server.
        DataServer.SetGUIObserver(m_GuiObserver)
        m_GuiObserver.GUIEvent(IGUIObserver.GuiManEventType.RestoreData, Nothing)
        Return True
    End Function

    Protected Overrides Sub TerminateBusiness()
        ' The model is cleared before the base tears down the rest.
        Me.DataModel.Clear()
        MyBase.TerminateBusiness()
    End Sub

    ''' <summary>
    ''' The server and mirror are fetched once for every event. Most cases only translate the event
    ''' into a GUI observer event. Only rtLanguageChanged and the Case Else branch pass the event to
    ''' the base.
    ''' </summary>
    Public Overrides Sub DtmEvent(ByVal aEvent As RTDtmEventType, Optional ByVal aEventParameter As Object = Nothing)
        Dim DataServer As CDtmServer
        Dim Mirror As CDtmMirror
        Dim DataAccepted As Boolean
        Dim EndUpload As Boolean
        Dim BeginUpload As Boolean
        Dim BeginUpDownload As Boolean
        Dim EndUpDownload As Boolean
        Dim NewFdtState As RTDtmFdtState

        DataServer = Me.DataModel.GetDataServer(CProcessTransServer.MainServerId)
        Mirror = DataServer.DtmMirror
        Select Case (aEvent)
            Case RTDtmEventType.rtDestroy
                m_GuiObserver.GUIEvent(IGUIObserver.GuiManEventType.DtmExit, Nothing)
            Case RTDtmEventType.rtPollingNotify
                m_GuiObserver.GUIEvent(IGUIObserver.GuiManEventType.CommunicationOnline, Nothing)
            Case RTDtmEventType.rtOfflineNotify
                m_GuiObserver.GUIEvent(IGUIObserver.GuiManEventType.CommunicationOffline, Nothing)
            Case RTDtmEventType.rtNetworkBrowsingNotify
                m_GuiObserver.GUIEvent(IGUIObserver.GuiManEventType.CommunicationNetwork, Nothing)
            Case RTDtmEventType.UIHandlerApplicationCreated
                ' While a UI handler application is open, the server works under the client key
                ' "FdtFrame". A history client with that key is registered, so the edits can later
                ' be rolled back or committed when the data sent notification arrives.
                DataServer.DtmServerContext.ClientKey = "FdtFrame"
                CType(Mirror, CProcessMirror).RegisterOriginator(CType(New CProcessHistoryClient(DataServer.DtmServerContext.ClientKey), IHistoryOriginator))

            Case RTDtmEventType.UIHandlerApplicationDataSentNotify
                ' Only an explicit False rejects the data. Nothing or True counts as accepted.
                ' Example: aEventParameter = Nothing gives DataAccepted = True.
                If (aEventParameter IsNot Nothing) AndAlso (CBool(aEventParameter) = False) Then
                    DataAccepted = False
                Else
                    DataAccepted = True
                End If
                If (DataAccepted = False) Then
                    ' On rejection, the mirror restores the values recorded in the history under
                    ' the session key.
                    Mirror.RestoreFromHistory(CType(New CProcessHistoryClient(DataServer.DtmServerContext.ClientKey), IHistoryLinkOriginator))
                Else
                    ' On acceptance, the history is discarded and the data set is validated
                    ' globally. The data set state becomes FloatingCheck if invalid modified
                    ' values remain, otherwise Ready, and the data is marked dirty.
                    CType(Mirror, CProcessMirror).ClearHistory(CType(New CProcessHistoryClient(DataServer.DtmServerContext.ClientKey), IHistoryLinkOriginator), Nothing)
                    DataServer.DoGlobalValidate(CCallContext.eAction.OpenDeviceEdit)
                    If (Mirror.IsInvalidModified(True)) Then
                        RTContext.DtmDataState.DataSetState = CRTDtmDataState.RTDtmDataSetState.FloatingCheck
                    Else
                        RTContext.DtmDataState.DataSetState = CRTDtmDataState.RTDtmDataSetState.Ready
                    End If
                    RTContext.DtmDataState.DataPersistState = IRTPersist.RTDataPersistState.IsDirty
                    ' DataSetChanged is raised only when the save request returns False and an
                    ' observer exists.
                    If (DataServer.DoSaveRequest = False) Then If (m_GuiObserver IsNot Nothing) Then m_GuiObserver.GUIEvent(IGUIObserver.GuiManEventType.DataSetChanged, Nothing)
                End If
                ' The key is cleared in both branches, which ends the session started at
                ' UIHandlerApplicationCreated.
                DataServer.DtmServerContext.ClientKey = String.Empty
            Case RTDtmEventType.UIHandlerApplicationValidateDataSetNotify
                m_GuiObserver.GUIEvent(IGUIObserver.GuiManEventType.DataSetChanged, Nothing)
            Case (RTDtmEventType.UIHandlerApplicationFailedNotify)
                Dim objGuiObserver As IGUIObserver
                ' The invoke id of each registered GUI is queued as a closed task before
                ' ApplicationFailed is raised.
                For Each objGuiObserver In m_GuiObserver.RegisteredGuis
                    RTContext.FDTContainer.AppClosedTasks.AddTask(objGuiObserver.InvokeId)
                Next
                m_GuiObserver.GUIEvent(IGUIObserver.GuiManEventType.ApplicationFailed, Nothing)
            Case RTDtmEventType.UIHandlerApplicationFinishedNotify
                m_GuiObserver.GUIEvent(IGUIObserver.GuiManEventType.ApplicationClosed, Nothing)
                ' After the close event, the default function is resynchronized only if GUIs are
                ' still registered.
                If (m_GuiObserver.RegisteredGuiCount > 0) Then UpdateDefaultFunction()

            Case RTDtmEventType.ConfigurationLoaded
                m_GuiObserver.GUIEvent(IGUIObserver.GuiManEventType.ConfigurationLoaded, Nothing)
            Case RTDtmEventType.rtLanguageChanged
                'Set data model language to current language
                DataModel.SetLanguage(RTContext.CurrentLanguageId)
                'Except Dtm used to raise global language changed Event
                MyBase.DtmEvent(aEvent, aEventParameter)

            Case RTDtmEventType.rtLocalizationChanged
                m_GuiObserver.GUIEvent(IGUIObserver.GuiManEventType.LanguageChanged, RTContext.CurrentLanguageId)

            Case RTDtmEventType.ComPlugInUploadNotify
                ' The counter's boolean result is passed on as the CommunicationInProgress
                ' payload. The finish case does the same with IsOffline.
                BeginUpload = m_GuiObserver.SetCommunicationInProgressCounter(CommunicationInProgressStates.InProgress)
                m_GuiObserver.GUIEvent(IGUIObserver.GuiManEventType.CommunicationInProgress, BeginUpload)
            Case RTDtmEventType.ComPlugInUploadFinishedNotify
                EndUpload = m_GuiObserver.SetCommunicationInProgressCounter(CommunicationInProgressStates.IsOffline)
                m_GuiObserver.GUIEvent(IGUIObserver.GuiManEventType.CommunicationInProgress, EndUpload)

                ' The upload result is forwarded to the GUIs. Only a True result triggers an
                ' automatic save at UpDownLoad level. CBool(Nothing) is False, so a missing result
                ' does not save.
                m_GuiObserver.GUIEvent(IGUIObserver.GuiManEventType.DataUpload, aEventParameter)
                If CBool(aEventParameter) Then
                    DataServer.DoSaveRequest(CDtmServer.AutoSaveRequestLevels.UpDownLoad)
                End If

            Case RTDtmEventType.ComPlugInDownloadNotify
                ' The download notifications mirror the upload ones: a counter change on start,
                ' then on finish the counter, the result event and a save request when the result
                ' is True.
                BeginUpDownload = m_GuiObserver.SetCommunicationInProgressCounter(CommunicationInProgressStates.InProgress)
                m_GuiObserver.GUIEvent(IGUIObserver.GuiManEventType.CommunicationInProgress, BeginUpDownload)

            Case RTDtmEventType.ComPlugInDownloadFinishedNotify
                EndUpDownload = m_GuiObserver.SetCommunicationInProgressCounter(CommunicationInProgressStates.IsOffline)
                m_GuiObserver.GUIEvent(IGUIObserver.GuiManEventType.CommunicationInProgress, EndUpDownload)

                m_GuiObserver.GUIEvent(IGUIObserver.GuiManEventType.DataDownload, aEventParameter)
                If CBool(aEventParameter) Then
                    DataServer.DoSaveRequest(CDtmServer.AutoSaveRequestLevels.UpDownLoad)
                End If

            Case Else
                'On initialization of Fdt getting the flag, if the configuration file has to be read
                If (aEvent = RTDtmEventType.FdtStateChanged) AndAlso (FdtState = RTDtmFdtState.Initialized) Then
                    NewFdtState = CType(aEventParameter, RTDtmFdtState)
                    Select Case (NewFdtState)
                        Case RTDtmFdtState.Prepared
                            'Set the config file before calling the standard process, it instantiates the function manager, which needs this config file
                            DataServer.SetConfig(DTMConfigFile)
                    End Select
                End If

                ' After the base has handled the event, FdtState holds the new state. Only
                ' Authorized and Initialized refresh the parameter locks; the other states do
                ' nothing more here.
                MyBase.DtmEvent(aEvent, aEventParameter)
                Select Case aEvent
                    Case RTDtmEventType.FdtStateChanged
                        Select Case Me.FdtState
                            Case RTDtmFdtState.Authorized
                                'Update all parameters, their readiness may have changed if user authorization level
                                'or operating mode have changed
                                DataModel.UpdateCommuncicationParameterLocks()
                            Case RTDtmFdtState.Initialized
                                'Update all parameters, their readiness may have necessary extensions
                                'open because values needed for those extensions are known now (like in FDTIS operating modes)
                                DataModel.UpdateCommuncicationParameterLocks()
                            Case RTDtmFdtState.Connected
                            Case RTDtmFdtState.CommDisconnected
                            Case Else

                        End Select
                    Case RTDtmEventType.FdtConfigurationLoaded
                        ' Raised after the base has processed the configuration load.
                        m_GuiObserver.GUIEvent(IGUIObserver.GuiManEventType.FdtConfigurationLoaded, Nothing)
                End Select
        End Select
    End Sub

    Protected Overrides Function IDtm_SetCommunication(ByVal communication As IFdtCommunication) As Boolean
        Dim DataServer As CDtmServer
        Dim Mirror As CDtmMirror
        Dim SdcTable As CSDCDependTable
        Dim SupportedProtocols As MIDETRA.DTM.FDT.Runtime.CRTDtmProtocols
        Dim BusCat As MIDETRA.DTM.FDT.Runtime.CRTDtmInit.RTBusCategory
        Dim BusCategoryIndex As Integer
        Dim ProtoIndex As Integer
        Dim ProtoVersion As String
        Dim ErrorRetries As Integer

        Tracer.EnterMethod(MethodBase.GetCurrentMethod, communication)
        Dim Success As Boolean = False
        Try
            If communication Is Nothing Then
                ' A Nothing communication succeeds only when the configuration flag allows it.
                ' Otherwise the method returns False.
                If CBool(DTMConfigFile.GetConfigValue("FDT.AcceptDeviceNullCommunication", False)) Then
                    RTContext.Tracer.ReportMessage("Accept null reference as communication for device.", ITracer.RTSeverity.rtInfo)
                    Success = MyBase.IDtm_SetCommunication(Nothing)
                End If
                Exit Try
            End If

            If Not (m_CommObj Is Nothing) Then
                Exit Try
            End If

            'Get DataServer
            DataServer = Me.DataModel.GetDataServer(CProcessTransServer.MainServerId)
            If (DataServer Is Nothing) Then Exit Try
            Mirror = DataServer.DtmMirror
            SdcTable = Mirror.SDCDependTable
            ' Communication is refused while communication parameters hold unapplied
            ' modifications, and a localized message is logged.
            If (Me.DataModel.IsCommunicationParameterModified()) Then
                RTContext.LogErrorMessage(DataServer.GetLanguageText("CommSetFailedDueModParams"))
                Exit Try
            End If

            SupportedProtocols = New MIDETRA.DTM.FDT.Runtime.CRTDtmProtocols
            ' Both conditions must hold: the frame's protocol XML must parse, and the device must
            ' declare bus categories.
            If SupportedProtocols.ReadXML(communication.GetSupportedProtocols, RTContext) AndAlso (RTContext.DtmDeviceInfo.BusCategoryObjects IsNot Nothing) Then
                For BusCategoryIndex = 0 To (RTContext.DtmDeviceInfo.BusCategoryObjects.Length - 1)
                    BusCat = RTContext.DtmDeviceInfo.BusCategoryObjects(BusCategoryIndex)
                    ' Only bus categories of type Protocol or Unknown are considered. The first
                    ' category in index order that has a supported match wins.
                    If (BusCat.CommunicationTypes = MIDETRA.DTM.FDT.Runtime.CRTDtmInit.RTBusCategory.RTDTMCommunicationType.Protocol) Or _
                            (BusCat.CommunicationTypes = MIDETRA.DTM.FDT.Runtime.CRTDtmInit.RTBusCategory.RTDTMCommunicationType.Unknown) Then
                        'Now evaluate all supported protocols and find, which one is supported by the device
                        For ProtoIndex = (SupportedProtocols.BusCategories.Length - 1) To 0 Step -1
                            ' The loop runs backwards. Without a match, the VB For counter ends
                            ' one step past 0, at -1. Example: with three protocols and no match,
                            ' indices 2, 1 and 0 are tried and ProtoIndex ends at -1, so no object
                            ' is built.
                            If MIDETRA.DTM.FDT.Runtime.CRTContext.GuidStringsMatch(BusCat.BusCategoryGUID, SupportedProtocols.BusCategories(ProtoIndex)) Then
                                Exit For
                            End If
                        Next
                        If (ProtoIndex >= 0) Then
                            'A matching protocol was found
                            'Create the protocol object from Id (Should be easy) and revision only
                            If (SdcTable IsNot Nothing) Then
                                ' The revision comes from the SDC entry PROTOCOL_REVISION, or is
                                ' empty when there is no SDC table.
                                ProtoVersion = SdcTable.GetItem("PROTOCOL_REVISION")
                            Else
                                ProtoVersion = String.Empty
                            End If
                            ' The active bus category is set before the factory call, so the
                            ' object is created for that category.
                            Me.DataModel.ProtocolFactory.ActiveBusCategory = BusCat.BusCategoryGUID
                            m_CommObj = Me.DataModel.ProtocolFactory.CreateCommProtocolObject(ProtoVersion)
                            Exit For
                        End If
                    End If
                Next
            End If

            ' The communication module must also start. If it does not, the protocol object is
            ' dropped and "not supported" is logged.
            If (m_CommObj Is Nothing) OrElse (DataServer.CreateCommunicationModule() = False) Then
                m_CommObj = Nothing
                RTContext.LogErrorMessage(Me.DataModel.GetDictonaryText("Not_supported_protocol"))
                Exit Try
            End If

            'Indicate that protocol must be validated 
            m_CommObj.ValidateDevice = True

            'CRT Communicator may use the object which is on hand of the communication module
            RTContext.Communicator.CommProtocolObject = m_CommObj
            'Try set communication to MyBase (the core Dtm)
            If MyBase.IDtm_SetCommunication(communication) = False Then
                ' A failed base call undoes each earlier step: the communicator's object is
                ' cleared, the module is stopped and m_CommObj is released.
                RTContext.Communicator.CommProtocolObject = Nothing
                DataServer.StopCommunicationModule()
                m_CommObj = Nothing
                Exit Try
            End If

            Success = True
            If CBool(DTMConfigFile.GetConfigValue("FDT.CommunicationProceedOnError", False)) Then
                RTContext.Communicator.ErrorBehavior = CRTCommunicator.RTCommunicationErrorBehavior.ProceedOnError
            End If

            'If retries is set in the sdc, apply communication retries
            If (SdcTable IsNot Nothing) AndAlso (SdcTable.GetItemValue("COMM_ERR_RETRIES", ErrorRetries)) Then
                RTContext.Communicator.CommunicationErrorRetries = ErrorRetries
            End If

            'Indicate communication established info via GUI observer
            If m_GuiObserver IsNot Nothing Then
                m_GuiObserver.GUIEvent(IGUIObserver.GuiManEventType.OnlineCommunication, True)
            End If

        Catch Ex As Exception
            ' Exceptions are traced and not rethrown, and the method returns whatever Success held
            ' at that point.
            Tracer.ReportException(Ex)
        Finally
            Tracer.LeaveMethod(Success)
        End Try
        Return (Success)
    End Function

    Protected Overrides Function IDtm_ReleaseCommunication() As Boolean
        Dim Success As Boolean = False
        Tracer.EnterMethod(MethodBase.GetCurrentMethod)

        Try
            Dim DataServer As CDtmServer
            'GetDataServer
            DataServer = Me.DataModel.GetDataServer(CProcessTransServer.MainServerId)
            ' Without a data server, stopping the module is skipped and the release continues. A
            ' module that fails to stop ends the release with False.
            If (DataServer IsNot Nothing) AndAlso (DataServer.StopCommunicationModule() = False) Then
                Exit Try
            End If
            ' If the base release fails, m_CommObj stays set, so a later SetCommunication call
            ' still exits early.
            If (MyBase.IDtm_ReleaseCommunication() = False) Then Exit Try
            m_CommObj = Nothing
            'New model: SimpleFdtServer must reset CRTCommunicator communication protocol objects
            'therefore we must set this to null now
            RTContext.Communicator.CommProtocolObject = Nothing

            'Indicate communication released info via GUI observer
            If m_GuiObserver IsNot Nothing Then
                m_GuiObserver.GUIEvent(IGUIObserver.GuiManEventType.OnlineCommunication, False)
            End If
            Success = True
        Catch Ex As Exception
            Tracer.ReportException(Ex)
        Finally
            Tracer.LeaveMethod(Success)
        End Try
        Return (Success)

    End Function

    Protected Overrides Sub IFdtCommunicationEvents_OnAbort(ByVal CommunicationReference As String)
        Tracer.EnterMethod(MethodBase.GetCurrentMethod, CommunicationReference)
        Try
            ' The communicator is marked disturbed before the base handles the abort. This goes
            ' through the DataServer property, so it needs a created model.
            DataServer.Communicator.SetDisturbed(True)
            MyBase.IFdtCommunicationEvents_OnAbort(CommunicationReference)
        Catch Ex As Exception
            Tracer.ReportException(Ex)
        Finally
            Tracer.LeaveMethod()
        End Try
    End Sub

    Protected Overrides Sub UpdateLoadedDataSet(ByVal aPropBag As CRTPropertyBag, ByVal aLoadedFormatId As String, ByVal aCurrentFormatId As String)
        ' The base conversion runs first. The extra step applies only when the loaded format id is
        ' empty.
        MyBase.UpdateLoadedDataSet(aPropBag, aLoadedFormatId, aCurrentFormatId)

        ' convert the property bag of DTM 1.1 format to DTM 1.2 format
        ' (initialize new _MAINPARAMETER table entries)
        If (aLoadedFormatId = "") Then
            Dim blockDesc As New CMainBlockDesc()
            Dim idx As Integer
            For idx = 0 To blockDesc.ParamCount - 1
                ' Each main parameter index gets the key _MAINPARAMETER.<index>. Keys already
                ' present are never overwritten.
                Dim key As String = "_MAINPARAMETER." + idx.ToString()
                If (Not (aPropBag.Contains(key))) Then
                    Dim paramDesc As CMainParameterDesc = blockDesc.ParamDesc(idx)
                    ' A missing entry is filled from the table key _MAINPARAMTABLE.<IDName> when
                    ' that holds a value, otherwise from the descriptor default. Example: index 0
                    ' with IDName N copies _MAINPARAMTABLE.N into _MAINPARAMETER.0.
                    Dim oldKey As String = "_MAINPARAMTABLE." + paramDesc.IDName
                    Dim value As Object = aPropBag.ReadProperty(oldKey, Nothing)
                    If (Not value Is Nothing) Then
                        ' use old value
                        aPropBag.WriteProperty(key, value, Nothing)
                    Else
                        ' use default value
                        aPropBag.WriteProperty(key, paramDesc.DefaultValue, Nothing)
                    End If
                End If
            Next
        End If
    End Sub

End Class
