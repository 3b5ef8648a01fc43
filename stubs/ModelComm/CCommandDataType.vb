' Stand-in for the outside assembly MIDETRA.DTM.Model.CommunicationModel: the device data type of a command parameter.
Namespace MIDETRA.DTM.Model.CommunicationModel

    ''' <summary>
    ''' The device data type of a parameter's System.TypeCode: Byte one unsigned byte, Single a
    ''' float, String a fixed-length text of the parameter's Length (big endian, packed ASCII).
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

        Friend Sub New(ByVal aType As System.TypeCode, ByVal anLength As Integer)
            Select Case aType
                Case System.TypeCode.Byte : m_DeviceType = eDataType.eUI1 : m_nSizeOf = 1
                Case System.TypeCode.Single : m_DeviceType = eDataType.eFloat : m_nSizeOf = 4
                Case System.TypeCode.String : m_DeviceType = eDataType.eString : m_nSizeOf = anLength
                Case Else : Throw New NotImplementedException()
            End Select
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

        Public ReadOnly Property BitSizeOf() As Integer
            Get
                Throw New NotImplementedException()
            End Get
        End Property

        Public ReadOnly Property IsBitType() As Boolean
            Get
                Return DeviceType = eDataType.eBit
            End Get
        End Property

    End Class

End Namespace
