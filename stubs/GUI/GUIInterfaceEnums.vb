' Stand-in for the outside assembly MIDETRA.DTM.GUI.Interface: the enums that the GUI interfaces hand out.

Namespace MIDETRA.DTM.GUI.Interface

    ''' <summary>
    ''' Which levels of a navigation node a question covers.
    ''' </summary>
    Public Enum NodeChildOption
        Self
        OneChildLevel
        SelfAndOneChildLevel
    End Enum

    ''' <summary>
    ''' The role of the user, from the plain user up to the administrator.
    ''' </summary>
    Public Enum UserRoleStates
        User
        Service
        Engineer
        Expert
        OEMService
        Administrator
    End Enum

End Namespace

Namespace MIDETRA.DTM.GUI.Interface.Remoting

    ''' <summary>
    ''' The communication state that a GUI shows. consNull: not communicating.
    ''' </summary>
    Public Enum ConnectionStates
        consNull
        OnlineDisconnected
        OnlineConnected
        OnlineDataExchange
        OnlineConnectionFailed
        OnlineDisconnectedWithDataExchange
    End Enum

    ''' <summary>
    ''' Where the data of the data set come from. The states with device data lie, in this
    ''' order, from UploadParameterInProgress to InProgress: the data server counts that range as
    ''' a device data source.
    ''' </summary>
    Public Enum DataSourceStates
        NoExtParamsWithoutDeviceData
        NoExtParamsWithoutDeviceDataForeignLocked
        ExtParamsWithoutDeviceData
        ExtParamsWithoutDeviceDataForeignLocked
        UploadParameterInProgress
        NoExtParamsWithDeviceData
        ExtParamsWithDeviceData
        ExtParamsWithDeviceDataForeignLocked
        InProgress
    End Enum

    ''' <summary>
    ''' The state of the instance data set as a GUI sees it.
    ''' </summary>
    Public Enum InstanceDataSetStates
        UploadFromDeviceWaiting
        ChangeVerificationWaiting
        DataChangedSinceDownload
        DataRejectedWaiting
        DataVerifiedWaiting
    End Enum

    ''' <summary>
    ''' Whether a communication is in progress. Names that mean the same share one value.
    ''' </summary>
    Public Enum CommunicationInProgressStates
        NoCommunicationInProgress = 0
        CommunicationInProgress = 1
        IsOffline = 2
        Idle = NoCommunicationInProgress
        InProgress = CommunicationInProgress
        eInProgress = CommunicationInProgress
    End Enum

End Namespace
