' Stand-in for the outside assembly MIDETRA.DTM.Model.CommunicationModel: the device data type of a command parameter.
Namespace MIDETRA.DTM.Model.CommunicationModel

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

        Public ReadOnly Property DeviceType() As eDataType
            Get
                Throw New NotImplementedException()
            End Get
        End Property

        Public ReadOnly Property ByteOrder() As eByteOrder
            Get
                Throw New NotImplementedException()
            End Get
        End Property

        Public ReadOnly Property StringAttr() As eStringAttr
            Get
                Throw New NotImplementedException()
            End Get
        End Property

        Public ReadOnly Property Encoding() As eStringEncoding
            Get
                Throw New NotImplementedException()
            End Get
        End Property

        ''' <summary>Size in bytes.</summary>
        Public ReadOnly Property SizeOf() As Integer
            Get
                Throw New NotImplementedException()
            End Get
        End Property

        ''' <summary>Size in bits of a bit field.</summary>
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
