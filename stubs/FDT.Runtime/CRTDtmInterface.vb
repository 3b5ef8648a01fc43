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
                Throw New NotImplementedException()
            End Get
        End Property

        ''' <summary>
        ''' The FDT version that the frame speaks.
        ''' </summary>
        Public ReadOnly Property DtmFdtVersion As CRTFdtVersionInfo
            Get
                Throw New NotImplementedException()
            End Get
        End Property

        ''' <summary>
        ''' Queue of calls to run later on the DTM's thread.
        ''' </summary>
        Public ReadOnly Property InQueue As CRTInQueue
            Get
                Throw New NotImplementedException()
            End Get
        End Property

#End Region

#Region "Events and key operations"

        Public Overridable Sub DtmEvent(ByVal aEvent As RTDtmEventType, Optional ByVal aEventParameter As Object = Nothing)
            Throw New NotImplementedException()
        End Sub

        Public Overridable Function ProhibitKeyOperation(ByVal aOperationKey As RTKeyOperation) As Boolean
            Throw New NotImplementedException()
        End Function

#End Region

#Region "Frame calls"

        Protected Overridable Function IDtm_Environment(ByVal SystemTag As String, ByVal container As Jigfdt.Fdt100.IFdtContainer) As Boolean
            Throw New NotImplementedException()
        End Function

        Protected Overridable Function IDtm_SetLanguage(ByVal LanguageId As Integer) As Boolean
            Throw New NotImplementedException()
        End Function

        Protected Overridable Function IDtm_PrepareToDelete() As Boolean
            Throw New NotImplementedException()
        End Function

        Protected Overridable Function IDtm_SetCommunication(ByVal communication As Jigfdt.Fdt100.IFdtCommunication) As Boolean
            Throw New NotImplementedException()
        End Function

        Protected Overridable Function IDtm_ReleaseCommunication() As Boolean
            Throw New NotImplementedException()
        End Function

        Protected Overridable Sub IFdtCommunicationEvents_OnAbort(ByVal CommunicationReference As String)
            Throw New NotImplementedException()
        End Sub

        ''' <summary>
        ''' Called after a data set is loaded whose format id differs from the current one.
        ''' </summary>
        Protected Overridable Sub UpdateLoadedDataSet(ByVal aPropBag As CRTPropertyBag, ByVal aLoadedFormatId As String, ByVal aCurrentFormatId As String)
            Throw New NotImplementedException()
        End Sub

        Protected Overridable Sub ReleaseEnvironment()
            Throw New NotImplementedException()
        End Sub

        ''' <summary>
        ''' The object that the DTM's GUIs connect to through remoting.
        ''' </summary>
        Protected MustOverride Function GetRemotingRoot() As MarshalByRefObject

#End Region

    End Class

    ''' <summary>
    ''' Queue of calls that run later on the DTM's thread.
    ''' </summary>
    Public Class CRTInQueue

        Public Sub AsyncInvoke(ByVal aTarget As Object, ByVal aMethodName As String, ByVal ParamArray aArguments() As Object)
            Throw New NotImplementedException()
        End Sub

        Public Sub AsyncInvoke(ByVal aTarget As Object, ByVal aMethod As System.Reflection.MethodBase, ByVal ParamArray aArguments() As Object)
            Throw New NotImplementedException()
        End Sub

    End Class

    ''' <summary>
    ''' An FDT version.
    ''' </summary>
    Public Class CRTFdtVersionInfo

        Public Shared ReadOnly FdtVersion121 As New CRTFdtVersionInfo()

        ''' <summary>
        ''' True when this version includes the given one.
        ''' </summary>
        Public Function Includes(ByVal aVersion As CRTFdtVersionInfo) As Boolean
            Throw New NotImplementedException()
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

            Public ReadOnly Property BusCategoryGUID As String
            Public ReadOnly Property CommunicationTypes As RTDTMCommunicationType
        End Class

        Public ReadOnly Property BusCategories As Guid()
        Public ReadOnly Property ManufacturerId As String
        Public ReadOnly Property DeviceTypeId As String
        Public ReadOnly Property SubDeviceType As String
        Public ReadOnly Property DeviceVersion As String

    End Class

End Namespace
