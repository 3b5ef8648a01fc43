' Stand-in for the outside assembly MIDETRA.DTM.FDT.Runtime: the DTM information interface and the information records it hands out.
Namespace MIDETRA.DTM.FDT.Runtime

    Public Interface IRTDtmInformation
        Function GetDtmInfo() As RTDtmInfo
        Function GetDeviceVersions() As RTDeviceVersionInfo()
        Function GetDeviceTypeIdentInfo(ByVal deviceTypeGuid As System.Guid) As RTDeviceTypeIdentInfo
        Function GetDtmLanguages() As Integer()
    End Interface

    ''' <summary>
    ''' The information about the DTM itself.
    ''' </summary>
    Public Class RTDtmInfo
        Public Name As String
        Public Vendor As String
        Public Version As String
    End Class

    ''' <summary>
    ''' The information about one supported device version.
    ''' </summary>
    Public Class RTDeviceVersionInfo
        Public DeviceTypeId As String
        Public ManufacturerId As String
        Public DeviceVersion As String
        Public SubDeviceType As String
        Public Name As String
        Public BusCategories As String()
    End Class

    ''' <summary>
    ''' The protocol of a device version.
    ''' </summary>
    Public Structure RTProtocolInfo
        Public Name As String
    End Structure

    ''' <summary>
    ''' One identification value of a device type: its name, value and regular expression.
    ''' </summary>
    Public Structure RTDeviceTypeIdentValue
        Public Name As String
        Public Value As String
        Public RegExpr As String
    End Structure

    ''' <summary>
    ''' The identification of a device type: its protocol and identification values.
    ''' </summary>
    Public Class RTDeviceTypeIdentInfo
        Public ProtocolInfo As RTProtocolInfo
        Public IdentValues() As RTDeviceTypeIdentValue
    End Class

End Namespace
