' Stand-in for the outside assembly MIDETRA.DTM.Model.CommunicationModel: a request or response parameter of a command.
Namespace MIDETRA.DTM.Model.CommunicationModel

    ''' <summary>
    ''' A parameter (of the mirror, or one that only its command carries) as a command sends or
    ''' receives it.
    ''' </summary>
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

        Private ReadOnly m_Parameter As Global.MIDETRA.DTM.Model.DataModel.CParameter
        Private ReadOnly m_strKey As String
        Private ReadOnly m_bNotRequested As Boolean
        Private m_Received As Object
        Private m_TimeStamp As Date

        Friend Sub New(ByVal aParameter As Global.MIDETRA.DTM.Model.DataModel.CParameter, ByVal astrKey As String, ByVal abNotRequested As Boolean)
            m_Parameter = aParameter
            m_strKey = astrKey
            m_bNotRequested = abNotRequested
        End Sub

        Public ReadOnly Property ServerKey() As String
            Get
                Return m_strKey
            End Get
        End Property

        ''' <summary>
        ''' The description's commands carry parameters only, no constants.
        ''' </summary>
        Public ReadOnly Property IsConstant() As Boolean
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property ConstantValue() As Object
            Get
                Throw New NotImplementedException()
            End Get
        End Property

        ''' <summary>
        ''' The value received from the device; before one is received, the parameter's value
        ''' (CProcessValue.Empty while it has none). A date is handed as an RFC 1123 text.
        ''' </summary>
        Public Property DeviceValue() As Object
            Get
                Dim lValue As Object = m_Received
                If lValue Is Nothing AndAlso Not m_Parameter.GetValue(lValue) Then Return Global.ICS.Libraries.ProcessModel.CProcessValue.Empty
                If TypeOf lValue Is Date Then Return CDate(lValue).ToString(RFC1123, System.Globalization.CultureInfo.InvariantCulture)
                Return lValue
            End Get
            Set(ByVal Value As Object)
                If TypeOf Value Is String AndAlso DataType.DeviceType = CCommandDataType.eDataType.eDateAndTime Then Value = Date.ParseExact(CStr(Value), RFC1123, System.Globalization.CultureInfo.InvariantCulture)
                m_Received = Value
            End Set
        End Property

        ''' <summary>
        ''' A date goes to and from commands as a text of this pattern; a received one becomes the
        ''' date it reads (its GMT is not taken for a time zone).
        ''' </summary>
        Private Shared ReadOnly RFC1123 As String = System.Globalization.DateTimeFormatInfo.InvariantInfo.RFC1123Pattern

        Public ReadOnly Property NotRequested() As Boolean
            Get
                Return m_bNotRequested
            End Get
        End Property

        Public ReadOnly Property DataType() As CCommandDataType
            Get
                Return New CCommandDataType(m_Parameter.Description)
            End Get
        End Property

        Public Sub TouchTimeStamp()
            m_TimeStamp = Date.UtcNow
        End Sub

        ''' <summary>
        ''' The parameter takes the command's status as its error (none for status 0); with
        ''' abCommit and status 0 it takes the received value. True when its value changed.
        ''' </summary>
        Friend Function Complete(ByVal aStatus As CCommandStatus, ByVal abCommit As Boolean) As Boolean
            Dim lbOk As Boolean = (aStatus.CommunicationStatus = 0)
            m_Parameter.m_ErrorCode = If(lbOk, Nothing, New Global.ICS.Libraries.ProcessModel.CProcessTagErrorCode(aStatus.CommunicationStatus, Global.ICS.Libraries.ProcessModel.CProcessTagErrorCode.eClass.eDeviceError, aStatus.Text))
            If Not (lbOk AndAlso abCommit) OrElse m_Received Is Nothing Then Return False
            Dim lOld As Global.ICS.Libraries.ProcessModel.CProcessValue = m_Parameter.Value
            Return m_Parameter.SetValue(New Global.ICS.Libraries.ProcessModel.CProcessValue(m_Received, m_Parameter.DataType)) AndAlso lOld <> m_Parameter.Value
        End Function

    End Class

End Namespace
