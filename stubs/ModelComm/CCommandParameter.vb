' Stand-in for the outside assembly MIDETRA.DTM.Model.CommunicationModel: a request or response parameter of a command.
Namespace MIDETRA.DTM.Model.CommunicationModel

    Public Class CCommandParameter

        Public Enum ConvertErrorType
            NoConversion
            ParValueEmpty
            ReadAccessParValueFailed
            ValueNotIntegerType
            StringLargerThanMaxSize
            CommandParWriteFailed
            DeviceValueNotAcceptedByPar
            ReceivedValueTooShort
            InvalidValueInReceivedStream
            NoValueReadFromStream
        End Enum

        Private m_ConversionError As ConvertErrorType = ConvertErrorType.NoConversion

        ''' <summary>Error of the last conversion to or from a stream.</summary>
        Public Property ConversionError() As ConvertErrorType
            Get
                Return m_ConversionError
            End Get
            Set(ByVal Value As ConvertErrorType)
                m_ConversionError = Value
            End Set
        End Property

        Public ReadOnly Property ServerKey() As String
            Get
                Throw New NotImplementedException()
            End Get
        End Property

        Public ReadOnly Property IsConstant() As Boolean
            Get
                Throw New NotImplementedException()
            End Get
        End Property

        Public ReadOnly Property ConstantValue() As Object
            Get
                Throw New NotImplementedException()
            End Get
        End Property

        Public Property DeviceValue() As Object
            Get
                Throw New NotImplementedException()
            End Get
            Set(ByVal Value As Object)
                Throw New NotImplementedException()
            End Set
        End Property

        Public ReadOnly Property NotRequested() As Boolean
            Get
                Throw New NotImplementedException()
            End Get
        End Property

        Public ReadOnly Property DataType() As CCommandDataType
            Get
                Throw New NotImplementedException()
            End Get
        End Property

        Public Sub TouchTimeStamp()
            Throw New NotImplementedException()
        End Sub

    End Class

End Namespace
