' The example's data model: the business layer's CDtmDataModel with the example device's channel.
Imports MIDETRA.DTM.DeviceDTM.Business
Imports MIDETRA.DTM.FDT.Runtime

''' <summary>
''' The data model of the example device: one channel, the primary value's 4-20 mA output.
''' </summary>
Public Class CExampleDataModel
    Inherits CDtmDataModel

    ''' <summary>
    ''' The id of the example's channel.
    ''' </summary>
    Public Const PvChannelId As String = "PV"

    Public Sub New(ByVal aRtContext As CRTContext)
        MyBase.New(aRtContext)
    End Sub

    ''' <summary>
    ''' The device specific part that CDtmDataModel asks for: the channels, by id.
    ''' </summary>
    Protected Overrides Sub CreateChannels()
        Dim lParameter As New CRTChannelParameter()
        lParameter.FDTChannelElement.Id = PvChannelId
        lParameter.FDTChannelTypeElement.GatewayBusCategory = String.Empty
        Channels.Add(PvChannelId, New CDtmChannel(RTContext, lParameter))
    End Sub

    ''' <summary>
    ''' The device's polling address is the example's communication parameter: communication is
    ''' not set while a client has modified it.
    ''' </summary>
    Public Overrides Function IsCommunicationParameterModified() As Boolean
        Return GetDataServer(ICS.Libraries.ProcessModel.CProcessTransServer.MainServerId).GetParameter("_MAIN.DEVICE_ADDRESS").IsModified
    End Function

    ''' <summary>
    ''' The device's physical address is its polling address; the other keys are the base's.
    ''' </summary>
    Protected Overrides Function DeviceDataKeyToParamName(ByVal aKey As IRTDataModel.RTDeviceDataKey) As String
        If aKey = IRTDataModel.RTDeviceDataKey.PhysicalAddress Then Return "_MAIN.DEVICE_ADDRESS"
        Return MyBase.DeviceDataKeyToParamName(aKey)
    End Function

End Class
