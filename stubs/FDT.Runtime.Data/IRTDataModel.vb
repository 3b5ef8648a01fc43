' Stand-in for the outside assembly MIDETRA.DTM.FDT.Runtime: the data model interface that the runtime calls on a DTM.
Namespace MIDETRA.DTM.FDT.Runtime

    Public Interface IRTDataModel

        Enum RTDeviceDataKey
            DeviceAddress
            DeviceTag
            API
            Bmcp
            DeviceStatus
            PhysicalAddress
        End Enum

        ReadOnly Property DtmInformation() As IRTDtmInformation
        Property ActiveBusCategory() As String
        Sub CreateDataModel(ByVal aDtmInit As CRTDtmInit)
        Property DeviceData(ByVal aKey As RTDeviceDataKey) As Object
        Function TriggerUpDownload(ByVal aInvokeId As String, ByVal aParameterPath As String, ByVal abDownload As Boolean) As Boolean
        Function CancelUpDownload(ByVal aInvokeId As String) As Boolean
        Function TriggerReadWrite(ByVal aInvokeId As String, ByVal aParameterList As IRTParameterList, ByVal abWrite As Boolean, ByVal aAuditTrailText As String, ByVal aCallback As IRTProgress) As Boolean
        Function CancelReadWrite(ByVal aInvokeId As String, ByVal aParameterList As IRTParameterList) As Boolean
        Function ReadDeviceStatus(ByVal aInvokeId As String, ByVal aParameterList As IRTParameterList, ByVal aCallback As IRTProgress) As Boolean
        Function GetParameterList(ByVal aParameterPath As String, Optional ByVal aFunctionCall As CRTFunctionCall = Nothing) As IRTParameterList
        Function GetParameterList(ByVal aParameterPath As String, ByVal aDatasetId As System.Guid) As IRTParameterList
        Function GetParameterList(ByVal aParameterNames() As String) As IRTParameterList
        Function GetParameterList(ByVal aParameterNames() As String, ByVal aDatasetId As System.Guid) As IRTParameterList
        Function CreateDataset(Optional ByVal aParameterPath As String = "") As System.Guid
        Function ChannelList() As IRTChannelList
        Function GetDtmFunctions() As CRTDtmFunctionInfo
        Property DataSetState() As CRTDtmDataState.RTDtmDataSetState

    End Interface

End Namespace
