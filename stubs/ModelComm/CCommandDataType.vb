' Stand-in for the outside assembly MIDETRA.DTM.Model.CommunicationModel: the device data type of a command parameter.
Namespace MIDETRA.DTM.Model.CommunicationModel

    ''' <summary>
    ''' The device data type that a parameter's description names (big endian, packed ASCII): its
    ''' Type (a System.TypeCode name) SByte I1, Int16 I2, Int32 I4, Byte UI1, UInt16 UI2, UInt32
    ''' UI4, Single Float, Double, DateTime DateAndTime (coded by the protocol), String a text of
    ''' its Length; an Int32 or UInt32 of Length 3 is I3 or UI3. FdtType bitEnumerator makes the
    ''' integer bits of its device size, hexString makes the String Length bytes given as hex digits.
    ''' </summary>
    Public Class CCommandDataType

        Public Enum eDataType
            eNoDataType
            eBit
            eI1
            eI2
            eI3
            eI4
            eUI1
            eUI2
            eUI3
            eUI4
            eFloat
            eDouble
            eDateAndTime
            eString
            eHexstring
        End Enum

        Public Enum eByteOrder
            BigEndian
            BigEndianBitMSB0
            LittleEndian
            LittleEndianBitMSB0
        End Enum

        Public Enum eStringAttr
            eFixedLen
            eVarLenTillZeroChar
            eVarLenTrailingLZ
        End Enum

        Public Enum eStringEncoding
            ePacked5
            eUTF16
            eSGML
            eUTF32
        End Enum

        Private ReadOnly m_DeviceType As eDataType
        Private ReadOnly m_nSizeOf As Integer

        Friend Sub New(ByVal aDesc As System.Xml.XmlElement)
            Dim lnLength As Integer
            Integer.TryParse(aDesc.GetAttribute("Length"), lnLength)
            Dim lb3 As Boolean = (lnLength = 3)
            m_nSizeOf = lnLength
            Select Case CType([Enum].Parse(GetType(System.TypeCode), aDesc.GetAttribute("Type")), System.TypeCode)
                Case System.TypeCode.SByte : m_DeviceType = eDataType.eI1 : m_nSizeOf = 1
                Case System.TypeCode.Int16 : m_DeviceType = eDataType.eI2 : m_nSizeOf = 2
                Case System.TypeCode.Int32 : m_DeviceType = If(lb3, eDataType.eI3, eDataType.eI4) : m_nSizeOf = If(lb3, 3, 4)
                Case System.TypeCode.Byte : m_DeviceType = eDataType.eUI1 : m_nSizeOf = 1
                Case System.TypeCode.UInt16 : m_DeviceType = eDataType.eUI2 : m_nSizeOf = 2
                Case System.TypeCode.UInt32 : m_DeviceType = If(lb3, eDataType.eUI3, eDataType.eUI4) : m_nSizeOf = If(lb3, 3, 4)
                Case System.TypeCode.Single : m_DeviceType = eDataType.eFloat : m_nSizeOf = 4
                Case System.TypeCode.Double : m_DeviceType = eDataType.eDouble : m_nSizeOf = 8
                Case System.TypeCode.DateTime : m_DeviceType = eDataType.eDateAndTime
                Case System.TypeCode.String : m_DeviceType = If(aDesc.GetAttribute("FdtType") = "hexString", eDataType.eHexstring, eDataType.eString)
                Case Else : Throw New NotSupportedException("No device data type has the type " & aDesc.GetAttribute("Type") & ".")
            End Select
            If aDesc.GetAttribute("FdtType") = "bitEnumerator" Then m_DeviceType = eDataType.eBit
        End Sub

        Public ReadOnly Property DeviceType() As eDataType
            Get
                Return m_DeviceType
            End Get
        End Property

        Public ReadOnly Property ByteOrder() As eByteOrder
            Get
                Return eByteOrder.BigEndian
            End Get
        End Property

        Public ReadOnly Property StringAttr() As eStringAttr
            Get
                Return eStringAttr.eFixedLen
            End Get
        End Property

        Public ReadOnly Property Encoding() As eStringEncoding
            Get
                Return eStringEncoding.ePacked5
            End Get
        End Property

        ''' <summary>Size in bytes.</summary>
        Public ReadOnly Property SizeOf() As Integer
            Get
                Return m_nSizeOf
            End Get
        End Property

        ''' <summary>Size in bits.</summary>
        Public ReadOnly Property BitSizeOf() As Integer
            Get
                Return 8 * m_nSizeOf
            End Get
        End Property

        Public ReadOnly Property IsBitType() As Boolean
            Get
                Return DeviceType = eDataType.eBit
            End Get
        End Property

    End Class

End Namespace
