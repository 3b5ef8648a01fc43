' Stand-in for the outside assembly MIDETRA.DTM.FDT.Runtime (namespace Comm): the byte stream that request and response frames are written to and read from.
Namespace MIDETRA.DTM.FDT.Runtime.Comm

    ''' <summary>
    ''' A growing byte buffer with a read position. Multi-byte values take a byte order flag
    ''' (little endian) and a bit order flag (MSB0).
    ''' </summary>
    Public Class CRTByteStream

        Public Enum RTByteStreamStringCoding
            RTAsciiString
            RTUnicodeString
            RTUTF8String
            RTUTF32String
        End Enum

        ''' <summary>
        ''' Reverses the bit order of every byte in place.
        ''' </summary>
        Public Shared Sub LSBToMSB(ByVal aBytes As Byte())
            Throw New NotImplementedException()
        End Sub

        Public ReadOnly Property Bytes() As Byte()
            Get
                Throw New NotImplementedException()
            End Get
        End Property

        Public ReadOnly Property Size() As Integer
            Get
                Throw New NotImplementedException()
            End Get
        End Property

        Public ReadOnly Property Position() As Integer
            Get
                Throw New NotImplementedException()
            End Get
        End Property

        Public Sub WriteUI1(ByVal aValue As Byte, ByVal abBitOrderMSB0 As Boolean)
            Throw New NotImplementedException()
        End Sub

        Public Sub WriteI1(ByVal aValue As Short, ByVal abBitOrderMSB0 As Boolean)
            Throw New NotImplementedException()
        End Sub

        Public Sub WriteI2(ByVal aValue As Short, ByVal abLittleEndian As Boolean, ByVal abBitOrderMSB0 As Boolean)
            Throw New NotImplementedException()
        End Sub

        Public Sub WriteI3(ByVal aValue As Integer, ByVal abLittleEndian As Boolean, ByVal abBitOrderMSB0 As Boolean)
            Throw New NotImplementedException()
        End Sub

        Public Sub WriteI4(ByVal aValue As Integer, ByVal abLittleEndian As Boolean, ByVal abBitOrderMSB0 As Boolean)
            Throw New NotImplementedException()
        End Sub

        Public Sub WriteUI2(ByVal aValue As Integer, ByVal abLittleEndian As Boolean, ByVal abBitOrderMSB0 As Boolean)
            Throw New NotImplementedException()
        End Sub

        Public Sub WriteUI3(ByVal aValue As Integer, ByVal abLittleEndian As Boolean, ByVal abBitOrderMSB0 As Boolean)
            Throw New NotImplementedException()
        End Sub

        Public Sub WriteUI4(ByVal aValue As Long, ByVal abLittleEndian As Boolean, ByVal abBitOrderMSB0 As Boolean)
            Throw New NotImplementedException()
        End Sub

        Public Sub WriteSingle(ByVal aValue As Single, ByVal abLittleEndian As Boolean, ByVal abBitOrderMSB0 As Boolean)
            Throw New NotImplementedException()
        End Sub

        Public Sub WriteDouble(ByVal aValue As Double, ByVal abLittleEndian As Boolean, ByVal abBitOrderMSB0 As Boolean)
            Throw New NotImplementedException()
        End Sub

        ''' <summary>
        ''' Writes a string in the given coding, padded with aFillChar or truncated as the flags
        ''' say. False if it is larger than anSize.
        ''' </summary>
        Public Function WriteString(ByVal aValue As String, ByVal aCoding As RTByteStreamStringCoding, ByVal anSize As Integer, _
                                    ByVal abPad As Boolean, ByVal abTruncate As Boolean, ByVal aFillChar As Char, _
                                    ByVal abCheckSize As Boolean) As Boolean
            Throw New NotImplementedException()
        End Function

        Public Sub WriteBytes(ByVal aBytes As Byte(), ByVal anSize As Integer)
            Throw New NotImplementedException()
        End Sub

        Public Function ReadUI1(ByVal abBitOrderMSB0 As Boolean) As Byte
            Throw New NotImplementedException()
        End Function

        Public Function ReadI1(ByVal abBitOrderMSB0 As Boolean) As Short
            Throw New NotImplementedException()
        End Function

        Public Function ReadI2(ByVal abLittleEndian As Boolean, ByVal abBitOrderMSB0 As Boolean) As Short
            Throw New NotImplementedException()
        End Function

        Public Function ReadI3(ByVal abLittleEndian As Boolean, ByVal abBitOrderMSB0 As Boolean) As Integer
            Throw New NotImplementedException()
        End Function

        Public Function ReadI4(ByVal abLittleEndian As Boolean, ByVal abBitOrderMSB0 As Boolean) As Integer
            Throw New NotImplementedException()
        End Function

        Public Function ReadUI2(ByVal abLittleEndian As Boolean, ByVal abBitOrderMSB0 As Boolean) As Integer
            Throw New NotImplementedException()
        End Function

        Public Function ReadUI3(ByVal abLittleEndian As Boolean, ByVal abBitOrderMSB0 As Boolean) As Integer
            Throw New NotImplementedException()
        End Function

        Public Function ReadUI4(ByVal abLittleEndian As Boolean, ByVal abBitOrderMSB0 As Boolean) As Long
            Throw New NotImplementedException()
        End Function

        Public Function ReadSingle(ByVal abLittleEndian As Boolean, ByVal abBitOrderMSB0 As Boolean) As Single
            Throw New NotImplementedException()
        End Function

        Public Function ReadDouble(ByVal abLittleEndian As Boolean, ByVal abBitOrderMSB0 As Boolean) As Double
            Throw New NotImplementedException()
        End Function

        ''' <summary>
        ''' Reads a string in the given coding from anSize bytes, trimming aFillChar when abTrim
        ''' is set.
        ''' </summary>
        Public Function ReadString(ByVal aCoding As RTByteStreamStringCoding, ByVal anSize As Integer, ByVal abTrim As Boolean, _
                                   ByVal aFillChar As Char, ByVal abStopAtZero As Boolean, ByVal abCheckSize As Boolean) As String
            Throw New NotImplementedException()
        End Function

        Public Function ReadBytes(ByVal anSize As Integer) As Byte()
            Throw New NotImplementedException()
        End Function

    End Class

End Namespace
