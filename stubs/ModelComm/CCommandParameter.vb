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
        ''' (CProcessValue.Empty while it has none) in its device type. A date is handed as an RFC 1123 text.
        ''' </summary>
        Public Property DeviceValue() As Object
            Get
                Dim lValue As Object = m_Received
                If lValue Is Nothing Then
                    If Not m_Parameter.GetValue(lValue) Then Return Global.ICS.Libraries.ProcessModel.CProcessValue.Empty
                    lValue = ToDeviceValue(lValue)
                End If
                If TypeOf lValue Is Date Then Return CDate(lValue).ToString(RFC1123, System.Globalization.CultureInfo.InvariantCulture)
                Return lValue
            End Get
            Set(ByVal Value As Object)
                If TypeOf Value Is String AndAlso DataType.DeviceType = CCommandDataType.eDataType.eDateAndTime Then Value = Date.ParseExact(CStr(Value), RFC1123, System.Globalization.CultureInfo.InvariantCulture)
                m_Received = Value
            End Set
        End Property

        ''' <summary>
        ''' A value of the model (in the parameter's DataType) in the device type of the description
        ''' (DeviceDataType); CProcessValue.Empty when it does not fit.
        ''' </summary>
        Friend Function ToDeviceValue(ByVal aValue As Object) As Object
            Dim lDeviceValue As Object = Global.ICS.Libraries.ProcessModel.CProcessValue.Empty
            Call New Global.ICS.Libraries.ProcessModel.CProcessValue(aValue, m_Parameter.DeviceDataType).GetValue(lDeviceValue)
            Return lDeviceValue
        End Function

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
        ''' The parameter takes the command's status as its error (none for status 0): a command
        ''' error when the device answered with it (abAnswered), else a communication error (no
        ''' answer, timeout, abort); with abCommit and status 0 it takes the received value,
        ''' converted to its DataType. True when its value changed.
        ''' </summary>
        Friend Function Complete(ByVal aStatus As CCommandStatus, ByVal abCommit As Boolean, ByVal abAnswered As Boolean) As Boolean
            Dim lbOk As Boolean = (aStatus.CommunicationStatus = 0)
            Dim lClass As Global.ICS.Libraries.ProcessModel.CProcessTagErrorCode.eClass = If(abAnswered, Global.ICS.Libraries.ProcessModel.CProcessTagErrorCode.eClass.eCommandError, Global.ICS.Libraries.ProcessModel.CProcessTagErrorCode.eClass.eCommunicationError)
            m_Parameter.m_ErrorCode = If(lbOk, Nothing, New Global.ICS.Libraries.ProcessModel.CProcessTagErrorCode(aStatus.CommunicationStatus, lClass, aStatus.Text))
            If Not (lbOk AndAlso abCommit) OrElse m_Received Is Nothing Then Return False
            Dim lOld As Global.ICS.Libraries.ProcessModel.CProcessValue = m_Parameter.Value
            Return m_Parameter.SetValue(New Global.ICS.Libraries.ProcessModel.CProcessValue(m_Received, m_Parameter.DataType)) AndAlso lOld <> m_Parameter.Value
        End Function

    End Class

End Namespace
