Imports MIDETRA.DTM.Model.DataModel

''' <summary>
''' Provider of DTM informations: the DTM info, the device versions and the protocol of a
''' version row, read from the same tables as the half in CDtmFunctionProvider.vb.
''' </summary>
Partial Friend Class CDtmInfoProvider

    Private Function CreateDtmInfo() As FDT.Runtime.RTDtmInfo
        Throw New NotImplementedException()
    End Function 'CreateDtmInfo

    Private Function CreateDeviceVersionInfo() As FDT.Runtime.RTDeviceVersionInfo()
        Throw New NotImplementedException()
    End Function 'CreateDeviceVersionInfo

    Private Function GetProtocolInfo(ByVal aVersionTable As CTrovisTable, ByVal anVersionRow As Integer, ByVal aMainTable As Hashtable) As FDT.Runtime.RTProtocolInfo
        Throw New NotImplementedException()
    End Function 'GetProtocolInfo

End Class 'CDtmInfoProvider
