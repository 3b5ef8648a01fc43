' Stand-in for the outside assembly MIDETRA.DTM.FDT.Runtime (namespace Comm): the communication packet, the protocol object and the command interfaces.
Namespace MIDETRA.DTM.FDT.Runtime.Comm

    ''' <summary>
    ''' A request or response frame exchanged with the device through the protocol object.
    ''' </summary>
    Public Class CRTCommPacket

        Public Sub New()
        End Sub

        Public Sub New(ByVal aData As Byte())
            Data = aData
        End Sub

        ''' <summary>
        ''' The frame's bytes, as the protocol object builds or reads them.
        ''' </summary>
        Public Property Data() As Byte()

        ''' <summary>
        ''' Communication error codes. 0 means no error. Codes named "cec..." are the FDT
        ''' communication errors.
        ''' </summary>
        Public Enum RTCommErrorCode
            cecTimeout = 1
            cecRTP_MS_SpABORTED
            cecRTP_MS_SpCONNECT
            cecRTP_MS_SpOTHER
            ErrorFromDevice
        End Enum

        ''' <summary>
        ''' The text of a communication error code for an FDT CommunicationError element: the
        ''' code's name without the prefix "cec" (cecTimeout gives "Timeout").
        ''' </summary>
        Public Shared Function EncodeCommunicationError(ByVal aCode As RTCommErrorCode) As String
            Dim lstrName As String = aCode.ToString()
            If lstrName.StartsWith("cec") Then Return lstrName.Substring(3)
            Return lstrName
        End Function

    End Class

    ''' <summary>
    ''' The protocol object of a bus category; the protocol plug-in derives its own.
    ''' </summary>
    Public Class CRTCommProtocol

        ''' <summary>
        ''' True if the device is to be validated before the first transaction.
        ''' </summary>
        Public Property ValidateDevice() As Boolean

    End Class

    Public Interface IRTCommand
        Property CommError() As CRTCommPacket.RTCommErrorCode
        ReadOnly Property FullName() As String
        Function BuildTransactionRequest(ByVal aRTContext As CRTContext, ByVal aRequestObj As CRTCommPacket, ByVal aDownload As Boolean) As Boolean
        Function EvaluateTransactionResponse(ByVal aRTContext As CRTContext, ByVal aResponseObj As CRTCommPacket, ByVal aDownload As Boolean) As Boolean
    End Interface

    Public Interface IRTCommandList
        Sub First(ByRef aCommand As IRTCommand, ByRef aDownLoad As Boolean)
        Sub NextElement(ByRef aCommand As IRTCommand, ByRef aDownLoad As Boolean)
    End Interface

    ''' <summary>
    ''' Conversions between byte arrays and hexadecimal strings.
    ''' </summary>
    Public Class CRTConvStr

        ''' <summary>
        ''' Two upper-case hex digits per byte, e.g. {1, 171} gives "01AB".
        ''' </summary>
        Public Shared Function ByteArrayToHexStr(ByVal aBytes As Byte()) As String
            Return System.BitConverter.ToString(aBytes).Replace("-", "")
        End Function

        ''' <summary>
        ''' The bytes of two hex digits each, e.g. "01AB" gives {1, 171}; an odd count is padded
        ''' with a leading 0 when abPadOdd is set, else its last digit is dropped.
        ''' </summary>
        Public Shared Function HexStrToByteArray(ByVal aHexStr As String, ByVal abPadOdd As Boolean) As Byte()
            If abPadOdd AndAlso aHexStr.Length Mod 2 = 1 Then aHexStr = "0" & aHexStr
            Dim lBytes(aHexStr.Length \ 2 - 1) As Byte
            For lIndex As Integer = 0 To lBytes.Length - 1
                lBytes(lIndex) = System.Convert.ToByte(aHexStr.Substring(2 * lIndex, 2), 16)
            Next
            Return lBytes
        End Function

    End Class

End Namespace
