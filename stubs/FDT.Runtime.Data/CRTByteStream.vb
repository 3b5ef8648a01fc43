' Stand-in for the outside assembly MIDETRA.DTM.FDT.Runtime (namespace Comm): the byte stream that request and response frames are written to and read from.
Namespace MIDETRA.DTM.FDT.Runtime.Comm

    ''' <summary>
    ''' A growing byte buffer with a read position. Multi-byte values take a byte order flag
    ''' (little endian) and a bit order flag (MSB0).
    ''' </summary>
    Public Class CRTByteStream

        ''' <summary>
        ''' Keeps its bytes in a list that every write appends to, while reads advance a position
        ''' from the start. A number is built least significant byte first, reversed unless the
        ''' little-endian flag is set, and each byte is bit-reversed under the MSB0 flag; reading
        ''' undoes these steps in the opposite order. For example, ReadI2 big endian on FF FE gives
        ''' 65534 minus 65536, which is -2. An integer write outside its width, such as
        ''' WriteI1(200), throws OverflowException. Reading past the end throws
        ''' EndOfStreamException. ReadString with a size of zero or less reads all remaining bytes.
        ''' </summary>
        Public Enum RTByteStreamStringCoding
            RTAsciiString
            RTUnicodeString
            RTUTF8String
            RTUTF32String
        End Enum

        Private ReadOnly m_Bytes As New System.Collections.Generic.List(Of Byte)
        Private m_nPosition As Integer

        Public Sub New()
        End Sub

        ''' <summary>
        ''' A stream to read the given bytes from the start.
        ''' </summary>
        Public Sub New(ByVal aBytes As Byte())
            m_Bytes.AddRange(aBytes)
        End Sub

        Private Shared Function Coding(ByVal aCoding As RTByteStreamStringCoding) As System.Text.Encoding
            Select Case aCoding
                Case RTByteStreamStringCoding.RTUnicodeString : Return System.Text.Encoding.BigEndianUnicode
                Case RTByteStreamStringCoding.RTUTF8String : Return System.Text.Encoding.UTF8
                Case RTByteStreamStringCoding.RTUTF32String : Return System.Text.Encoding.UTF32
            End Select
            Return System.Text.Encoding.ASCII
        End Function

        ''' <summary>
        ''' Writes the bytes of a number, given least significant first.
        ''' </summary>
        Private Sub WriteNumber(ByVal aBytes As Byte(), ByVal abLittleEndian As Boolean, ByVal abBitOrderMSB0 As Boolean)
            If Not abLittleEndian Then System.Array.Reverse(aBytes)
            If abBitOrderMSB0 Then LSBToMSB(aBytes)
            m_Bytes.AddRange(aBytes)
        End Sub

        ''' <summary>
        ''' Reads anSize bytes of a number and gives them least significant first.
        ''' </summary>
        Private Function ReadNumber(ByVal anSize As Integer, ByVal abLittleEndian As Boolean, ByVal abBitOrderMSB0 As Boolean) As Byte()
            Dim lBytes As Byte() = ReadBytes(anSize)
            If abBitOrderMSB0 Then LSBToMSB(lBytes)
            If Not abLittleEndian Then System.Array.Reverse(lBytes)
            Return lBytes
        End Function

        ''' <summary>
        ''' Writes an integer in anSize bytes, signed (two's complement) or not; a value outside
        ''' that width is refused with an OverflowException.
        ''' </summary>
        Private Sub WriteInteger(ByVal aValue As Long, ByVal anSize As Integer, ByVal abSigned As Boolean, ByVal abLittleEndian As Boolean, ByVal abBitOrderMSB0 As Boolean)
            Dim lnLow As Long = If(abSigned, -(1L << (8 * anSize - 1)), 0L)
            If aValue < lnLow OrElse aValue > lnLow + (1L << (8 * anSize)) - 1 Then Throw New System.OverflowException()
            Dim lBytes As Byte() = System.BitConverter.GetBytes(aValue)
            System.Array.Resize(lBytes, anSize)
            WriteNumber(lBytes, abLittleEndian, abBitOrderMSB0)
        End Sub

        ''' <summary>
        ''' Reads an integer of anSize bytes, signed (two's complement) or not.
        ''' </summary>
        Private Function ReadInteger(ByVal anSize As Integer, ByVal abSigned As Boolean, ByVal abLittleEndian As Boolean, ByVal abBitOrderMSB0 As Boolean) As Long
            Dim lBytes As Byte() = ReadNumber(anSize, abLittleEndian, abBitOrderMSB0)
            Dim lnValue As Long = 0
            For lIndex As Integer = anSize - 1 To 0 Step -1
                lnValue = (lnValue << 8) Or lBytes(lIndex)
            Next
            If abSigned AndAlso lBytes(anSize - 1) >= &H80 Then lnValue -= 1L << (8 * anSize)
            Return lnValue
        End Function

        ''' <summary>
        ''' Reverses the bit order of every byte in place.
        ''' </summary>
        Public Shared Sub LSBToMSB(ByVal aBytes As Byte())
            For lIndex As Integer = 0 To aBytes.Length - 1
                Dim lnIn As Integer = aBytes(lIndex)
                Dim lnOut As Integer = 0
                For lBit As Integer = 0 To 7
                    If (lnIn And (1 << lBit)) <> 0 Then lnOut = lnOut Or (&H80 >> lBit)
                Next
                aBytes(lIndex) = CByte(lnOut)
            Next
        End Sub

        Public ReadOnly Property Bytes() As Byte()
            Get
                Return m_Bytes.ToArray()
            End Get
        End Property

        Public ReadOnly Property Size() As Integer
            Get
                Return m_Bytes.Count
            End Get
        End Property

        Public ReadOnly Property Position() As Integer
            Get
                Return m_nPosition
            End Get
        End Property

        Public Sub WriteUI1(ByVal aValue As Byte, ByVal abBitOrderMSB0 As Boolean)
            WriteNumber(New Byte() {aValue}, True, abBitOrderMSB0)
        End Sub

        Public Sub WriteI1(ByVal aValue As Short, ByVal abBitOrderMSB0 As Boolean)
            WriteInteger(aValue, 1, True, True, abBitOrderMSB0)
        End Sub

        Public Sub WriteI2(ByVal aValue As Short, ByVal abLittleEndian As Boolean, ByVal abBitOrderMSB0 As Boolean)
            WriteInteger(aValue, 2, True, abLittleEndian, abBitOrderMSB0)
        End Sub

        Public Sub WriteI3(ByVal aValue As Integer, ByVal abLittleEndian As Boolean, ByVal abBitOrderMSB0 As Boolean)
            WriteInteger(aValue, 3, True, abLittleEndian, abBitOrderMSB0)
        End Sub

        Public Sub WriteI4(ByVal aValue As Integer, ByVal abLittleEndian As Boolean, ByVal abBitOrderMSB0 As Boolean)
            WriteInteger(aValue, 4, True, abLittleEndian, abBitOrderMSB0)
        End Sub

        Public Sub WriteUI2(ByVal aValue As Integer, ByVal abLittleEndian As Boolean, ByVal abBitOrderMSB0 As Boolean)
            WriteInteger(aValue, 2, False, abLittleEndian, abBitOrderMSB0)
        End Sub

        Public Sub WriteUI3(ByVal aValue As Integer, ByVal abLittleEndian As Boolean, ByVal abBitOrderMSB0 As Boolean)
            WriteInteger(aValue, 3, False, abLittleEndian, abBitOrderMSB0)
        End Sub

        Public Sub WriteUI4(ByVal aValue As Long, ByVal abLittleEndian As Boolean, ByVal abBitOrderMSB0 As Boolean)
            WriteInteger(aValue, 4, False, abLittleEndian, abBitOrderMSB0)
        End Sub

        Public Sub WriteSingle(ByVal aValue As Single, ByVal abLittleEndian As Boolean, ByVal abBitOrderMSB0 As Boolean)
            WriteNumber(System.BitConverter.GetBytes(aValue), abLittleEndian, abBitOrderMSB0)
        End Sub

        Public Sub WriteDouble(ByVal aValue As Double, ByVal abLittleEndian As Boolean, ByVal abBitOrderMSB0 As Boolean)
            WriteNumber(System.BitConverter.GetBytes(aValue), abLittleEndian, abBitOrderMSB0)
        End Sub

        ''' <summary>
        ''' Writes a string in the given coding, padded with aFillChar or truncated as the flags
        ''' say. False if it is larger than anSize.
        ''' </summary>
        Public Function WriteString(ByVal aValue As String, ByVal aCoding As RTByteStreamStringCoding, ByVal anSize As Integer, _
                                    ByVal abPad As Boolean, ByVal abTruncate As Boolean, ByVal aFillChar As Char, _
                                    ByVal abCheckSize As Boolean) As Boolean
            Dim lBytes As New System.Collections.Generic.List(Of Byte)(Coding(aCoding).GetBytes(aValue))
            If lBytes.Count > anSize Then
                If abTruncate Then
                    lBytes.RemoveRange(anSize, lBytes.Count - anSize)
                ElseIf abCheckSize Then
                    Return False
                End If
            End If
            Dim lFill As Byte() = Coding(aCoding).GetBytes(New Char() {aFillChar})
            While abPad AndAlso lBytes.Count < anSize
                lBytes.AddRange(lFill)
            End While
            m_Bytes.AddRange(lBytes)
            Return True
        End Function

        Public Sub WriteBytes(ByVal aBytes As Byte(), ByVal anSize As Integer)
            Dim lBytes(anSize - 1) As Byte
            System.Array.Copy(aBytes, lBytes, System.Math.Min(anSize, aBytes.Length))
            m_Bytes.AddRange(lBytes)
        End Sub

        Public Function ReadUI1(ByVal abBitOrderMSB0 As Boolean) As Byte
            Return ReadNumber(1, True, abBitOrderMSB0)(0)
        End Function

        Public Function ReadI1(ByVal abBitOrderMSB0 As Boolean) As Short
            Return CShort(ReadInteger(1, True, True, abBitOrderMSB0))
        End Function

        Public Function ReadI2(ByVal abLittleEndian As Boolean, ByVal abBitOrderMSB0 As Boolean) As Short
            Return CShort(ReadInteger(2, True, abLittleEndian, abBitOrderMSB0))
        End Function

        Public Function ReadI3(ByVal abLittleEndian As Boolean, ByVal abBitOrderMSB0 As Boolean) As Integer
            Return CInt(ReadInteger(3, True, abLittleEndian, abBitOrderMSB0))
        End Function

        Public Function ReadI4(ByVal abLittleEndian As Boolean, ByVal abBitOrderMSB0 As Boolean) As Integer
            Return CInt(ReadInteger(4, True, abLittleEndian, abBitOrderMSB0))
        End Function

        Public Function ReadUI2(ByVal abLittleEndian As Boolean, ByVal abBitOrderMSB0 As Boolean) As Integer
            Return CInt(ReadInteger(2, False, abLittleEndian, abBitOrderMSB0))
        End Function

        Public Function ReadUI3(ByVal abLittleEndian As Boolean, ByVal abBitOrderMSB0 As Boolean) As Integer
            Return CInt(ReadInteger(3, False, abLittleEndian, abBitOrderMSB0))
        End Function

        Public Function ReadUI4(ByVal abLittleEndian As Boolean, ByVal abBitOrderMSB0 As Boolean) As Long
            Return ReadInteger(4, False, abLittleEndian, abBitOrderMSB0)
        End Function

        Public Function ReadSingle(ByVal abLittleEndian As Boolean, ByVal abBitOrderMSB0 As Boolean) As Single
            Return System.BitConverter.ToSingle(ReadNumber(4, abLittleEndian, abBitOrderMSB0), 0)
        End Function

        Public Function ReadDouble(ByVal abLittleEndian As Boolean, ByVal abBitOrderMSB0 As Boolean) As Double
            Return System.BitConverter.ToDouble(ReadNumber(8, abLittleEndian, abBitOrderMSB0), 0)
        End Function

        ''' <summary>
        ''' Reads a string in the given coding from anSize bytes, trimming aFillChar when abTrim
        ''' is set.
        ''' </summary>
        Public Function ReadString(ByVal aCoding As RTByteStreamStringCoding, ByVal anSize As Integer, ByVal abTrim As Boolean, _
                                   ByVal aFillChar As Char, ByVal abStopAtZero As Boolean, ByVal abCheckSize As Boolean) As String
            If anSize <= 0 OrElse (Not abCheckSize AndAlso anSize > Size - Position) Then anSize = Size - Position
            Dim lstrValue As String = Coding(aCoding).GetString(ReadBytes(anSize))
            If abStopAtZero AndAlso lstrValue.IndexOf(vbNullChar) >= 0 Then lstrValue = lstrValue.Substring(0, lstrValue.IndexOf(vbNullChar))
            If abTrim Then lstrValue = lstrValue.TrimEnd(aFillChar)
            Return lstrValue
        End Function

        Public Function ReadBytes(ByVal anSize As Integer) As Byte()
            If anSize > Size - Position Then Throw New System.IO.EndOfStreamException()
            Dim lBytes As Byte() = m_Bytes.GetRange(m_nPosition, anSize).ToArray()
            m_nPosition += anSize
            Return lBytes
        End Function

    End Class

End Namespace
