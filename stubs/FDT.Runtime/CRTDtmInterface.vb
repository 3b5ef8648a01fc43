' Stand-in for the outside assembly MIDETRA.DTM.FDT.Runtime: the DTM object that the frame calls, its events, states and init data.
Namespace MIDETRA.DTM.FDT.Runtime

    ''' <summary>
    ''' Key operations a DTM may prohibit (CRTDtmInterface.ProhibitKeyOperation).
    ''' </summary>
    Public Enum RTKeyOperation
        UpDownLoad
    End Enum

    ''' <summary>
    ''' The runtime side of the DTM: it takes the frame's IDtm and IFdtCommunicationEvents calls
    ''' and passes them to the Overridable IDtm_* and IFdtCommunicationEvents_* members, which
    ''' the project overrides (CDtmInterface, CDtmBusiness, CDeviceDtm).
    ''' </summary>
    Public MustInherit Class CRTDtmInterface
        Implements Jigfdt.Fdt100.IDtm

        ''' <summary>
        ''' Events passed to DtmEvent.
        ''' </summary>
        Public Enum RTDtmEventType
            StatusChanged
            FdtStateChanged
            ProjectOpen
            rtDestroy
            rtPollingNotify
            rtOfflineNotify
            rtNetworkBrowsingNotify
            rtLanguageChanged
            rtLocalizationChanged
            DeviceCurrentLanguageIdChanged
            UIHandlerApplicationCreated
            UIHandlerApplicationDataSentNotify
            UIHandlerApplicationValidateDataSetNotify
            UIHandlerApplicationFailedNotify
            UIHandlerApplicationFinishedNotify
            ConfigurationLoaded
            FdtConfigurationLoaded
            ComPlugInUploadNotify
            ComPlugInUploadFinishedNotify
            ComPlugInDownloadNotify
            ComPlugInDownloadFinishedNotify
        End Enum

        ''' <summary>
        ''' States of the DTM in the frame (FdtState). Names that mean the same share one value.
        ''' </summary>
        Public Enum RTDtmFdtState
            FDT_DTM_STATUS_INIT
            Initialized = FDT_DTM_STATUS_INIT
            Prepared
            Authorized
            Connected
            CommDisconnected
            FDT_DTM_STATUS_CLOSE
        End Enum

        Private ReadOnly m_RtContext As CRTContext
        Private ReadOnly m_InQueue As New CRTInQueue()
        ' Nothing until InitNew or ReleaseEnvironment moves the state.
        Private m_FdtState As RTDtmFdtState?

        Public Sub New(ByVal aRtContext As CRTContext)
            m_RtContext = aRtContext
        End Sub

#Region "Properties"

        Protected ReadOnly Property RTContext As CRTContext
            Get
                Return m_RtContext
            End Get
        End Property

        ''' <summary>
        ''' The context's method tracer.
        ''' </summary>
        Public ReadOnly Property Tracer As MIDETRA.DTM.[Global].Tracing.CMethodTracer
            Get
                Return m_RtContext.Tracer
            End Get
        End Property

        ''' <summary>
        ''' The current state; after the base DtmEvent(FdtStateChanged, newState) it holds the new state.
        ''' </summary>
        Public ReadOnly Property FdtState As RTDtmFdtState
            Get
                Return m_FdtState.GetValueOrDefault()
            End Get
        End Property

        ''' <summary>
        ''' The FDT version that the frame speaks: the frame stand-in speaks FDT 1.2.1.
        ''' </summary>
        Public ReadOnly Property DtmFdtVersion As CRTFdtVersionInfo
            Get
                Return CRTFdtVersionInfo.FdtVersion121
            End Get
        End Property

        ''' <summary>
        ''' Queue of calls to run later on the DTM's thread.
        ''' </summary>
        Public ReadOnly Property InQueue As CRTInQueue
            Get
                Return m_InQueue
            End Get
        End Property

#End Region

#Region "Events and key operations"

        ''' <summary>
        ''' The runtime's own handling after the overrides: StatusChanged, rtLanguageChanged and ProjectOpen need nothing more here.
        ''' </summary>
        Public Overridable Sub DtmEvent(ByVal aEvent As RTDtmEventType, Optional ByVal aEventParameter As Object = Nothing)
            Select Case aEvent
                Case RTDtmEventType.StatusChanged, RTDtmEventType.rtLanguageChanged, RTDtmEventType.ProjectOpen, RTDtmEventType.FdtConfigurationLoaded, RTDtmEventType.DeviceCurrentLanguageIdChanged
                Case RTDtmEventType.FdtStateChanged
                    ' The frame's new state is the event parameter.
                    m_FdtState = CType(aEventParameter, RTDtmFdtState)
                Case Else
                    Throw New NotImplementedException()
            End Select
        End Sub

        ''' <summary>
        ''' Moves FdtState and raises StatusChanged when the state changes.
        ''' </summary>
        Private Sub SetFdtState(ByVal aState As RTDtmFdtState)
            If m_FdtState.HasValue AndAlso m_FdtState.Value = aState Then Return
            m_FdtState = aState
            DtmEvent(RTDtmEventType.StatusChanged)
        End Sub

        Public Overridable Function ProhibitKeyOperation(ByVal aOperationKey As RTKeyOperation) As Boolean
            Throw New NotImplementedException()
        End Function

#End Region

#Region "Frame calls"

        ''' <summary>
        ''' Keeps the system tag and hands the container to RTContext.FDTContainer (created here if the DTM made none).
        ''' </summary>
        Protected Overridable Function IDtm_Environment(ByVal SystemTag As String, ByVal container As Jigfdt.Fdt100.IFdtContainer) As Boolean
            m_RtContext.SystemTag = SystemTag
            If m_RtContext.FDTContainer Is Nothing Then m_RtContext.FDTContainer = New CRTFdtContainerInterface(m_RtContext)
            m_RtContext.FDTContainer.SetFdtContainer(container)
            Return True
        End Function

        ''' <summary>
        ''' Sets the context's current language and raises rtLanguageChanged.
        ''' </summary>
        Protected Overridable Function IDtm_SetLanguage(ByVal LanguageId As Integer) As Boolean
            m_RtContext.CurrentLanguageId = LanguageId
            DtmEvent(RTDtmEventType.rtLanguageChanged)
            Return True
        End Function

        ''' <summary>
        ''' The runtime itself has nothing against deleting the DTM.
        ''' </summary>
        Protected Overridable Function IDtm_PrepareToDelete() As Boolean
            Return True
        End Function

        ''' <summary>
        ''' The communicator takes the channel (Nothing: none).
        ''' </summary>
        Protected Overridable Function IDtm_SetCommunication(ByVal communication As Jigfdt.Fdt100.IFdtCommunication) As Boolean
            m_RtContext.Communicator.SetFdtCommunication(communication)
            Return True
        End Function

        Protected Overridable Function IDtm_ReleaseCommunication() As Boolean
            m_RtContext.Communicator.SetFdtCommunication(Nothing)
            Return True
        End Function

        ''' <summary>
        ''' The communicator ends what runs and marks the connection failed.
        ''' </summary>
        Protected Overridable Sub IFdtCommunicationEvents_OnAbort(ByVal CommunicationReference As String)
            m_RtContext.Communicator.OnAbort()
        End Sub

        ''' <summary>
        ''' The communication sink passes the channel's abort here.
        ''' </summary>
        Friend Sub OnAbort(ByVal aCommunicationReference As String)
            IFdtCommunicationEvents_OnAbort(aCommunicationReference)
        End Sub

        ''' <summary>
        ''' Format id of the data sets that Save writes (under DATA_SET_FORMAT_KEY); a bag without one is of the older format "".
        ''' </summary>
        Private Const DataSetFormatId As String = "1.2"
        Private Const DATA_SET_FORMAT_KEY As String = "RTDataSetFormatId"

        ''' <summary>
        ''' Called by Load, before the persist objects read the bag, when the bag's format id differs
        ''' from the current one. The runtime itself has nothing to convert.
        ''' </summary>
        Protected Overridable Sub UpdateLoadedDataSet(ByVal aPropBag As CRTPropertyBag, ByVal aLoadedFormatId As String, ByVal aCurrentFormatId As String)
        End Sub

        ''' <summary>
        ''' Called after CLOSE: lets go of the frame's container.
        ''' </summary>
        Protected Overridable Sub ReleaseEnvironment()
            If m_RtContext.FDTContainer IsNot Nothing Then m_RtContext.FDTContainer.SetFdtContainer(Nothing)
        End Sub

        ''' <summary>
        ''' The object that the DTM's GUIs connect to through remoting.
        ''' </summary>
        Protected MustOverride Function GetRemotingRoot() As MarshalByRefObject

        ''' <summary>
        ''' What a GUI in another application domain or process connects with: the remoting root
        ''' (GetRemotingRoot), marshaled.
        ''' </summary>
        Public Function MarshalRemotingRoot() As System.Runtime.Remoting.ObjRef
            Return System.Runtime.Remoting.RemotingServices.Marshal(GetRemotingRoot())
        End Function

#End Region

#Region "Jigfdt.Fdt100.IDtm (the frame's calls, traced)"

        ''' <summary>
        ''' Runs one of the frame's calls between EnterMethod and LeaveMethod; an exception is
        ''' reported and gives False. The calls that the DTM queued meanwhile run once it returns.
        ''' </summary>
        Private Function Traced(ByVal aMethod As System.Reflection.MethodBase, ByVal aCall As Func(Of Boolean), ByVal ParamArray aArguments() As Object) As Boolean
            Dim result As Boolean = False
            Tracer.EnterMethod(aMethod, aArguments)
            Try
                result = aCall()
            Catch ex As Exception
                Tracer.ReportException(ex)
            Finally
                Tracer.LeaveMethod(result)
            End Try
            m_InQueue.Run()
            Return result
        End Function

        ''' <summary>
        ''' A request of the frame that the runtime passes to the data model (up- or download,
        ''' reading or writing chosen parameters, the device status, a cancel), run as a frame's call.
        ''' </summary>
        Public Function DataModelRequest(ByVal aRequest As Func(Of IRTDataModel, Boolean)) As Boolean
            Return Traced(System.Reflection.MethodBase.GetCurrentMethod(), Function() aRequest(m_RtContext.DataModel))
        End Function

        Private Function Fdt_Environment(ByVal systemTag As String, ByVal container As Jigfdt.Fdt100.IFdtContainer) As Boolean Implements Jigfdt.Fdt100.IDtm.Environment
            Return Traced(System.Reflection.MethodBase.GetCurrentMethod(), Function() IDtm_Environment(systemTag, container), systemTag, container)
        End Function

        ''' <summary>
        ''' Builds the init data from the first device version, passes it to every persist object
        ''' and to the data model, then moves to FDT_DTM_STATUS_INIT. False when the data model refuses.
        ''' </summary>
        Private Function Fdt_InitNew(ByVal deviceType As String) As Boolean Implements Jigfdt.Fdt100.IDtm.InitNew
            Return Traced(System.Reflection.MethodBase.GetCurrentMethod(),
                Function()
                    Dim dtmInit As CRTDtmInit = CreateDtmInit()
                    m_RtContext.DtmDataState.InitNew(dtmInit)
                    m_RtContext.DataModel.CreateDataModel(dtmInit)
                    SetFdtState(RTDtmFdtState.FDT_DTM_STATUS_INIT)
                    Return True
                End Function, deviceType)
        End Function

        Private Function CreateDtmInit() As CRTDtmInit
            Dim versions As RTDeviceVersionInfo() = m_RtContext.DtmInformation.DeviceVersions
            If versions Is Nothing OrElse versions.Length = 0 Then Throw New InvalidOperationException("The DTM information names no device version.")
            Return New CRTDtmInit(versions(0))
        End Function

        ''' <summary>
        ''' Every persist object writes to the frame's bag, then the format id; the data set is persistent.
        ''' </summary>
        Private Function Fdt_Save(ByVal propertyBag As System.Collections.IDictionary) As Boolean Implements Jigfdt.Fdt100.IDtm.Save
            Return Traced(System.Reflection.MethodBase.GetCurrentMethod(),
                Function()
                    Dim bag As New CRTPropertyBag(propertyBag)
                    m_RtContext.DtmDataState.WriteToPropBag(bag)
                    bag.WriteProperty(DATA_SET_FORMAT_KEY, DataSetFormatId)
                    m_RtContext.DtmDataState.DataPersistState = IRTPersist.RTDataPersistState.Persistent
                    Return True
                End Function, propertyBag)
        End Function

        ''' <summary>
        ''' Takes the place of InitNew: the data model is created, a bag of another format id goes
        ''' through UpdateLoadedDataSet, every persist object reads the bag, then the state moves to
        ''' FDT_DTM_STATUS_INIT.
        ''' </summary>
        Private Function Fdt_Load(ByVal propertyBag As System.Collections.IDictionary) As Boolean Implements Jigfdt.Fdt100.IDtm.Load
            Return Traced(System.Reflection.MethodBase.GetCurrentMethod(),
                Function()
                    m_RtContext.DataModel.CreateDataModel(CreateDtmInit())
                    Dim bag As New CRTPropertyBag(propertyBag)
                    Dim loadedFormatId As String = CStr(bag.ReadProperty(DATA_SET_FORMAT_KEY, String.Empty))
                    If loadedFormatId <> DataSetFormatId Then UpdateLoadedDataSet(bag, loadedFormatId, DataSetFormatId)
                    m_RtContext.DtmDataState.ReadFromPropBag(bag)
                    m_RtContext.DtmDataState.DataPersistState = IRTPersist.RTDataPersistState.Persistent
                    SetFdtState(RTDtmFdtState.FDT_DTM_STATUS_INIT)
                    Return True
                End Function, propertyBag)
        End Function

        Private Function Fdt_SetLanguage(ByVal languageId As Integer) As Boolean Implements Jigfdt.Fdt100.IDtm.SetLanguage
            Return Traced(System.Reflection.MethodBase.GetCurrentMethod(), Function() IDtm_SetLanguage(languageId), languageId)
        End Function

        ''' <summary>
        ''' Moves to FDT_DTM_STATUS_CLOSE, then calls ReleaseEnvironment().
        ''' </summary>
        Private Function Fdt_ReleaseEnvironment() As Boolean Implements Jigfdt.Fdt100.IDtm.ReleaseEnvironment
            Return Traced(System.Reflection.MethodBase.GetCurrentMethod(),
                Function()
                    SetFdtState(RTDtmFdtState.FDT_DTM_STATUS_CLOSE)
                    ReleaseEnvironment()
                    Return True
                End Function)
        End Function

        ''' <summary>
        ''' The frame names its user: the runtime's user information takes it.
        ''' </summary>
        Private Function Fdt_Config(ByVal userInformation As String) As Boolean Implements Jigfdt.Fdt100.IDtm.Config
            m_RtContext.UserInformation.Load(userInformation)
            Return True
        End Function

        Private Function Fdt_PrivateDialogEnabled(ByVal enabled As Boolean) As Boolean Implements Jigfdt.Fdt100.IDtm.PrivateDialogEnabled
            m_RtContext.PrivateDialogEnabled = enabled
            Return True
        End Function

        Private Function Fdt_PrepareToDelete() As Boolean Implements Jigfdt.Fdt100.IDtm.PrepareToDelete
            Return Traced(System.Reflection.MethodBase.GetCurrentMethod(), Function() IDtm_PrepareToDelete())
        End Function

        Private Function Fdt_SetCommunication(ByVal communication As Jigfdt.Fdt100.IFdtCommunication) As Boolean Implements Jigfdt.Fdt100.IDtm.SetCommunication
            Return Traced(System.Reflection.MethodBase.GetCurrentMethod(), Function() IDtm_SetCommunication(communication), communication)
        End Function

        Private Function Fdt_ReleaseCommunication() As Boolean Implements Jigfdt.Fdt100.IDtm.ReleaseCommunication
            Return Traced(System.Reflection.MethodBase.GetCurrentMethod(), Function() IDtm_ReleaseCommunication())
        End Function

#End Region

    End Class

    ''' <summary>
    ''' Queue of calls that run later on the DTM's thread: the runtime runs them (Run) when a
    ''' call of the frame or an event of the frame's channel has been handled.
    ''' </summary>
    Public Class CRTInQueue

        Private ReadOnly m_Calls As New System.Collections.Generic.Queue(Of System.Action)

        Public Sub AsyncInvoke(ByVal aTarget As Object, ByVal aMethodName As String, ByVal ParamArray aArguments() As Object)
            AsyncInvoke(aTarget, aTarget.GetType().GetMethod(aMethodName), aArguments)
        End Sub

        Public Sub AsyncInvoke(ByVal aTarget As Object, ByVal aMethod As System.Reflection.MethodBase, ByVal ParamArray aArguments() As Object)
            m_Calls.Enqueue(Sub() aMethod.Invoke(aTarget, aArguments))
        End Sub

        ''' <summary>
        ''' Runs the queued calls in order, also those queued meanwhile.
        ''' </summary>
        Friend Sub Run()
            While m_Calls.Count > 0
                m_Calls.Dequeue()()
            End While
        End Sub

    End Class

    ''' <summary>
    ''' An FDT version.
    ''' </summary>
    Public Class CRTFdtVersionInfo

        Public Shared ReadOnly FdtVersion121 As New CRTFdtVersionInfo(New Version(1, 2, 1))

        Private ReadOnly m_Version As Version

        Private Sub New(ByVal aVersion As Version)
            m_Version = aVersion
        End Sub

        ''' <summary>
        ''' True when this version includes the given one (is the same or later).
        ''' </summary>
        Public Function Includes(ByVal aVersion As CRTFdtVersionInfo) As Boolean
            Return m_Version >= aVersion.m_Version
        End Function

    End Class

    ''' <summary>
    ''' What the frame tells the DTM when a data set is created (InitNew).
    ''' </summary>
    Public Class CRTDtmInit

        ''' <summary>
        ''' A bus category of the device.
        ''' </summary>
        Public Class RTBusCategory

            Public Enum RTDTMCommunicationType
                Unknown
                Protocol
            End Enum

            Friend Sub New(ByVal aBusCategoryGUID As String, ByVal aCommunicationTypes As RTDTMCommunicationType)
                BusCategoryGUID = aBusCategoryGUID
                CommunicationTypes = aCommunicationTypes
            End Sub

            Public ReadOnly Property BusCategoryGUID As String
            Public ReadOnly Property CommunicationTypes As RTDTMCommunicationType
        End Class

        ''' <summary>
        ''' The init data of a device version; its bus category strings become GUIDs.
        ''' </summary>
        Friend Sub New(ByVal aVersion As RTDeviceVersionInfo)
            DeviceTypeId = aVersion.DeviceTypeId
            ManufacturerId = aVersion.ManufacturerId
            DeviceVersion = aVersion.DeviceVersion
            SubDeviceType = aVersion.SubDeviceType
            If aVersion.BusCategories Is Nothing Then
                BusCategories = New Guid() {}
            Else
                BusCategories = Array.ConvertAll(aVersion.BusCategories, Function(aCategory As String) New Guid(aCategory))
            End If
        End Sub

        Public ReadOnly Property BusCategories As Guid()
        Public ReadOnly Property ManufacturerId As String
        Public ReadOnly Property DeviceTypeId As String
        Public ReadOnly Property SubDeviceType As String
        Public ReadOnly Property DeviceVersion As String

    End Class

End Namespace
