Imports MIDETRA.DTM.Global.Tracing

'**
'* Definitions of config entries for the Device DTM.
'**
<System.Runtime.InteropServices.ComVisible(False)> _
Public Module DtmConfigEntries
    '** trace dest; type: CTraceService.TraceDestination, def: TraceDestination.eAutoSelect
    Public Const TRACE_DESTINATION_KEY As String = "Trace.Destination"
    ''' <summary>
    ''' Each _KEY names a configuration entry. The matching _DEF is the value of the stated type
    ''' to fall back to when the entry is absent.
    ''' </summary>
    Public Const TRACE_DESTINATION_DEF As CTraceService.TraceDestination = CTraceService.TraceDestination.eAutoSelect

    '** trace verbosity; type: ITracer.RTSeverity, def: ITracer.RT_SEV_INFO
    Public Const TRACE_LEVEL_KEY As String = "Trace.Level"
    Public Const TRACE_LEVEL_DEF As ITracer.RTSeverity = ITracer.RT_SEV_INFO

    '** trace log name; type: string, def: MIDETRA_DTM-Master
    Public Const TRACE_LOGNAME_KEY As String = "Trace.LogName"
    Public Const TRACE_LOGNAME_DEF As String = "MIDETRA_DTM-Master"

    '** trace ensured log size in kilobyte; type: integer, def: 256
    Public Const TRACE_ENSURED_LOGSIZE_IN_KB_KEY As String = "Trace.EnsuredLogSizeInKB"
    ''' <summary>
    ''' The size is given in kilobytes, so the default 256 stands for 256 x 1024 = 262,144
    ''' bytes.
    ''' </summary>
    Public Const TRACE_ENSURED_LOGSIZE_IN_KB_DEF As Integer = 256

    '** trace datamodel validation errors; type boolean, def: true
    Public Const TRACE_TRACE_DATAMODEL_ERRORS_KEY As String = "Trace.TraceDataModelErrors"
    Public Const TRACE_TRACE_DATAMODEL_ERRORS_DEF As Boolean = True

    '** trace max arguments length; type int, def: 750
    Public Const TRACE_MAX_ARGUMENT_LENGTH_KEY As String = "Trace.MaxArgumentLength"
    Public Const TRACE_MAX_ARGUMENT_LENGTH_DEF As Integer = 750

    '** fdt async save behavior; type: bool, def: false
    Public Const FDT_ASYNC_SAVE_BEHAVIOR_KEY As String = "FDT.AsyncSaveBehavior"
    Public Const FDT_ASYNC_SAVE_BEHAVIOR_DEF As Boolean = False

    '** fdt auto save request information detail level; type: int, def: 0
    Public Const FDT_AUTO_SAVE_REQUEST_KEY As String = "FDT.AutoSaveRequest"
    ''' <summary>
    ''' The key comment gives type int and default 0, but the constant is typed as the
    ''' AutoSaveRequestLevels enum with the None level as default.
    ''' </summary>
    Public Const FDT_AUTO_SAVE_REQUEST_DEF As CDtmServer.AutoSaveRequestLevels = CDtmServer.AutoSaveRequestLevels.None

    '** default fdt persistent communication timeout in seconds; type: int, def: 60
    Public Const FDT_COMMUNICATION_TIMEOUT_KEY As String = "FDT.CommunicationTimeout"
    ''' <summary>
    ''' The unit is seconds, not milliseconds. Where a millisecond API is fed, the default 60
    ''' becomes 60,000 ms.
    ''' </summary>
    Public Const FDT_COMMUNICATION_TIMEOUT_DEF As Integer = 60

    '** if a communication request by an fdt client is blocked or fails, continue or terminate;
    '** type: bool, def: false
    Public Const FDT_COMMUNICATION_PROCEED_ON_ERROR_KEY As String = "FDT.CommunicationProceedOnError"
    ''' <summary>
    ''' With False, a blocked or failed request from an FDT client is terminated instead of
    ''' continued.
    ''' </summary>
    Public Const FDT_COMMUNICATION_PROCEED_ON_ERROR_DEF As Boolean = False

    '** transient after dataset state change; type: bool, def: true
    Public Const FDT_TRANSIENT_AFTER_DATASET_STATE_CHANGE_KEY As String = "FDT.TransientAfterDataSetStateChange"
    Public Const FDT_TRANSIENT_AFTER_DATASET_STATE_CHANGE_DEF As Boolean = True

    '** dtm accepts null communication; type: bool, def: false
    Public Const FDT_ACCEPT_DEVICE_NULL_COMMUNICATION_KEY As String = "FDT.AcceptDeviceNullCommunication"
    Public Const FDT_ACCEPT_DEVICE_NULL_COMMUNICATION_DEF As Boolean = False

    '** FDT client is able to request communication even when device DTM is going offline; type bool, def true
    Public Const FDT_ACCEPT_COMM_REQUEST_WHILE_GOING_OFFLINE_KEY As String = "FDT.AcceptCommRequestWhileGoingOffline"
    ''' <summary>
    ''' Unlike its neighbouring FDT flags, this one defaults to True, so requests are accepted
    ''' while going offline unless configured off.
    ''' </summary>
    Public Const FDT_ACCEPT_COMM_REQUEST_WHILE_GOING_OFFLINE_DEF As Boolean = True

    '** GUI instances are allowed to issue asychronous commands; type bool, def false
    Public Const GUI_ASYNC_BEHAVIOR_KEY As String = "GUI.AsyncBehavior"
    Public Const GUI_ASYNC_BEHAVIOR_DEF As Boolean = False

    '** GUI instances display invisible parameters; type bool, def false
    Public Const GUI_SHOW_INVISIBLE_PARAMETER_KEY As String = "GUI.ShowInvisibleParameter"
    Public Const GUI_SHOW_INVISIBLE_PARAMETER_DEF As Boolean = False

    '** dtm displays internal GUI messages in a private message box; type bool, def false
    Public Const GUI_PRIVATE_MESSAGEBOX_KEY As String = "GUI.PrivateMessageBox"
    Public Const GUI_PRIVATE_MESSAGEBOX_DEF As Boolean = False

    '** suppression of parameter and parameterset validation when parameter is changed in guis
    '** a gui does not rely on validation of the datamodel server, thus internal validation is suppressed (saves time);
    '** type bool, def false 
    Public Const MODEL_SUPPRESS_VALIDATION_KEY As String = "Model.SuppressValidation"
    ''' <summary>
    ''' True removes the data model server's own parameter and parameter set validation, so GUIs
    ''' must not rely on it.
    ''' </summary>
    Public Const MODEL_SUPPRESS_VALIDATION_DEF As Boolean = False
End Module
