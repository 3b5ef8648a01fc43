' Wraps one CCommand so it can run as a runtime command. It turns the command's request parameters
' into a byte stream and parses a received byte stream back into its response parameters.
' Subclasses supply packet framing, date encoding and the mapping from numeric error codes to
' command status. This base class supplies per-type encoding with byte and bit order, bit packing,
' lookup of suspended parameters and audit-trail collection. The bit cursor (m_nCurBits,
' m_nCurBitsPos) is shared by consecutive parameters within one pass, and InitReadWrite resets it
' before each request build and each response evaluation.
Imports System.Globalization
Imports System.Reflection
Imports MIDETRA.DTM.FDT.Runtime
Imports MIDETRA.DTM.FDT.Runtime.Comm
Imports MIDETRA.DTM.[Global].Tracing
Imports MIDETRA.DTM.Model.CommunicationModel
Imports ICS.Libraries.ProcessModel

''' <summary>
''' Holds the wrapped command, the runtime context and a download flag fixed at construction.
''' DownloadMode reads that flag, while the stream methods take their own aDownload argument to
''' choose between the request and response lists.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public MustInherit Class CDtmCommand
    Implements MIDETRA.DTM.FDT.Runtime.Comm.IRTCommand

    ' Communication error code of last communication task
    Protected m_CommError As CRTCommPacket.RTCommErrorCode = 0

    ' read or write communication
#Region "members"
    ''' <summary>
    ''' Set once in the constructor and exposed through DownloadMode. It decides whether
    ''' non-requested parameters take their values from suspended commands and whether audit events
    ''' are recorded.
    ''' </summary>
    Private m_bDownLoad As Boolean = False

    ' the runtime context
    Protected m_RtContext As CRTContext

    ' the wrapped protocol independent command
    Protected m_Command As CCommand

    ' Holds command that is suspended and in queue to be executed when original command is finished
    Private m_SuspendedCommandList As CCommandList

    ''' <summary>
    ''' The partially filled byte during bit packing. It carries bits from one eBit parameter to the
    ''' next within a single request or response pass.
    ''' </summary>
    Private m_nCurBits As Long = 0
    ''' <summary>
    ''' Number of bits of m_nCurBits already used, from 0 to 8. A value of 0 means a new byte must
    ''' be started or read. A value of 8 means the byte is full but not yet written or left; for
    ''' example, an 8-bit field starting at position 0 ends at 8.
    ''' </summary>
    Private m_nCurBitsPos As Integer = 0

    ''' <summary>
    ''' Defaults used by EvaluateCommandResponsesFromStream: a busy transaction is repeated up to 3
    ''' times, 3000 ms apart.
    ''' </summary>
    Private m_nBusyRetryCount As Integer = 3
    Private m_nBusyRetryDelay As Integer = 3000

    ''' <summary>
    ''' Defaults for delayed-response retries, 10 repeats 3000 ms apart, exposed through the
    ''' DelayedResponseRetry properties.
    ''' </summary>
    Private m_nDelayedResponseRetryCount As Integer = 10
    Private m_nDelayedResponseRetryDelay As Integer = 3000

    ''' <summary>
    ''' Audit events for the download parameters written by the last WriteCommandRequestsToStream.
    ''' It is Nothing when no events are pending, and it is cleared on each new write and after the
    ''' events are reported.
    ''' </summary>
    Private m_AuditTrailEvents As ArrayList
#End Region


    ' Factory method for getting correct RT command status of last communication
    Protected MustOverride Function CreateCmdStatusFromErrorCode(ByVal aCommError As Integer) As CCommandStatus

    ' Building and sending request, receiving and evaluating response
    Protected MustOverride Function BuildRequestPacket(ByVal aRequestObj As CRTCommPacket, ByVal aDownload As Boolean) As Boolean
    ''' <summary>
    ''' Called through EvaluateTransactionResponse, which catches any exception, logs it and reports
    ''' False.
    ''' </summary>
    Protected MustOverride Function EvaluateResponsePacket(ByVal aResponseObj As CRTCommPacket, ByVal aDownload As Boolean) As Boolean

    ' Read and write values from/into stream
    Protected MustOverride Sub WriteDateToStream(ByVal aStream As MIDETRA.DTM.FDT.Runtime.Comm.CRTByteStream, ByVal aDate As Date)
    ''' <summary>
    ''' Date encoding is protocol specific. The stream read/write helpers call these for
    ''' eDateAndTime and convert to and from RFC1123 strings around them.
    ''' </summary>
    Protected MustOverride Function ReadDateFromStream(ByVal aStream As MIDETRA.DTM.FDT.Runtime.Comm.CRTByteStream) As Date


#Region "IRTCommand implementation"


    ' Interface property: Communication error code of last communication task
    Public Property CommError() As MIDETRA.DTM.FDT.Runtime.Comm.CRTCommPacket.RTCommErrorCode Implements MIDETRA.DTM.FDT.Runtime.Comm.IRTCommand.CommError
        Get
            Return m_CommError
        End Get
        Set(ByVal Value As MIDETRA.DTM.FDT.Runtime.Comm.CRTCommPacket.RTCommErrorCode)
            ' A nonzero code also replaces the wrapped command's status through the subclass
            ' factory. Setting zero changes only this field and leaves the command status as it
            ' was.
            m_CommError = Value
            ' In addition to CommError member, the wrapped command status is also set
            If m_CommError Then m_Command.Status = CreateCmdStatusFromErrorCode(Value)
        End Set
    End Property

    ' Interface property: Unified full name of command
    Public ReadOnly Property FullName() As String Implements MIDETRA.DTM.FDT.Runtime.Comm.IRTCommand.FullName
        Get
            ' The command's ID serves as its full name.
            Return m_Command.ID
        End Get
    End Property


    ' Situates query and response parameters in command request and evaluates command response
    Public Function BuildTransactionRequest(ByVal aRTContext As MIDETRA.DTM.FDT.Runtime.CRTContext, ByVal aRequestObj As MIDETRA.DTM.FDT.Runtime.Comm.CRTCommPacket, ByVal aDownload As Boolean) As Boolean Implements MIDETRA.DTM.FDT.Runtime.Comm.IRTCommand.BuildTransactionRequest
        ' Tracing brackets the call. On an exception the error is logged and the function falls
        ' through, returning the default False. LeaveMethod then reports False because pSuccess
        ' was never set.
        aRTContext.Tracer.EnterMethod(MethodBase.GetCurrentMethod(), aRTContext, aRequestObj, aDownload)
        Dim pSuccess As Boolean = False
        Try
            pSuccess = BuildRequestPacket(aRequestObj, aDownload)
            Return pSuccess
        Catch exc As Exception
            aRTContext.LogErrorMessage(GetDictonaryText("Comm.build_request_failed"))
            aRTContext.Tracer.ReportException(exc)
        Finally
            aRTContext.Tracer.LeaveMethod(pSuccess)
        End Try
    End Function
    ''' <summary>
    ''' Same pattern as BuildTransactionRequest: the subclass result is passed through, and
    ''' exceptions are logged and become False.
    ''' </summary>
    Public Function EvaluateTransactionResponse(ByVal aRTContext As MIDETRA.DTM.FDT.Runtime.CRTContext, ByVal aResponseObj As MIDETRA.DTM.FDT.Runtime.Comm.CRTCommPacket, ByVal aDownload As Boolean) As Boolean Implements MIDETRA.DTM.FDT.Runtime.Comm.IRTCommand.EvaluateTransactionResponse
        aRTContext.Tracer.EnterMethod(MethodBase.GetCurrentMethod(), aRTContext, aResponseObj, aDownload)
        Dim pSuccess As Boolean = False
        Try
            pSuccess = EvaluateResponsePacket(aResponseObj, aDownload)
            Return pSuccess
        Catch exc As Exception
            aRTContext.LogErrorMessage(GetDictonaryText("Comm.eval_response_failed"))
            aRTContext.Tracer.ReportException(exc)
        Finally
            aRTContext.Tracer.LeaveMethod(pSuccess)
        End Try
    End Function

#End Region


    ' Constructor: Creates General Device DTM command
    Public Sub New(ByVal aCommand As CCommand, _
                   ByVal bDownload As Boolean, _
                   ByVal aRTContext As MIDETRA.DTM.FDT.Runtime.CRTContext, _
                   ByVal aSuspendedCommandList As CCommandList)
        ' keep reference of wrapped command and context
        m_RtContext = aRTContext
        m_Command = aCommand
        m_bDownLoad = bDownload

        ' The suspended list is consulted only when writing requests in download mode.
        m_SuspendedCommandList = aSuspendedCommandList
        ' No audit events are pending until a download request is written.
        m_AuditTrailEvents = Nothing
    End Sub


    ' Evaluates status code of current transaction and sets that to command status, if no other status
    ' has been already reported (by reading response if exists) and set by received answer with status.
    ' The function is intended to report status codes other than ResponseOK.
    Public Sub EvaluateTransactionStatusCode(ByVal StatusCode As MIDETRA.DTM.FDT.Runtime.CRTTransaction.RTTransactionStatusCode)
        ' Only fills an empty status, so a status already set from a response or through CommError
        ' is never overwritten. Any status code not listed below, such as success, leaves
        ' pCommErrStatusCode at 0 and the status Nothing.
        If m_Command.Status Is Nothing Then
            ' If communication status was other than RTStatusOk, then comm error status code 
            ' is set to command status
            Dim pCommErrStatusCode As Integer = 0
            ' Three groups: a response timeout or an abort gives 101, a general communication
            ' error gives 100, and sending, callback and OPI failures give 102. The number is
            ' passed to the subclass factory.
            Select Case StatusCode
                Case CRTTransaction.RTTransactionStatusCode.RTStatusMessageResponseTimeOutError, CRTTransaction.RTTransactionStatusCode.RTStatusOperationAbortedError
                    pCommErrStatusCode = 101
                Case CRTTransaction.RTTransactionStatusCode.RTStatusCommunicationError
                    pCommErrStatusCode = 100
                Case CRTTransaction.RTTransactionStatusCode.RTStatusMessageSendingError, _
                     CRTTransaction.RTTransactionStatusCode.RTStatusMessageCallbackError, _
                     CRTTransaction.RTTransactionStatusCode.RTStatusOPIFailed, _
                     CRTTransaction.RTTransactionStatusCode.RTStatusCallbackFailed
                    pCommErrStatusCode = 102

            End Select
            If pCommErrStatusCode > 0 Then
                m_Command.Status = CreateCmdStatusFromErrorCode(pCommErrStatusCode)
            End If
        End If
    End Sub

#Region "Properties"


    ' Flag if command is wrapped in read or write transaction
    Public ReadOnly Property DownloadMode() As Boolean
        Get
            Return m_bDownLoad
        End Get
    End Property

    ' Retry communication count in case of busy response
    Public Property BusyRetryCount() As Integer
        Get
            Return m_nBusyRetryCount
        End Get
        Set(ByVal nVal As Integer)
            ' No bounds are checked. Zero or a negative value disables busy retries, because the
            ' first busy response already raises the counter to 1.
            m_nBusyRetryCount = nVal
        End Set
    End Property

    ' Delay (in ms) between retries in case of busy response
    Public Property BusyRetryDelay() As Integer
        Get
            Return m_nBusyRetryDelay
        End Get
        Set(ByVal nVal As Integer)
            m_nBusyRetryDelay = nVal
        End Set
    End Property

    ''' <summary>
    ''' Retry count for delayed responses, default 10.
    ''' </summary>
    Public Property DelayedResponseRetryCount() As Integer
        Get
            Return m_nDelayedResponseRetryCount
        End Get
        Set(ByVal nVal As Integer)
            m_nDelayedResponseRetryCount = nVal
        End Set
    End Property

    ''' <summary>
    ''' Delay in ms between delayed-response retries, default 3000.
    ''' </summary>
    Public Property DelayedResponseRetryDelay() As Integer
        Get
            Return m_nDelayedResponseRetryDelay
        End Get
        Set(ByVal nVal As Integer)
            m_nDelayedResponseRetryDelay = nVal
        End Set
    End Property
#End Region

    ' Transforms the writing byte order information of command data type into a byte order flag and a bit order flag
    Private Sub TransformByteOrderType(ByVal aByteOrder As CCommandDataType.eByteOrder, _
                                       ByRef aByteOrderLittleEndian As Boolean, _
                                       ByRef aBitOrderMSB0 As Boolean)
        ' Each of the four known values sets a byte order flag and a bit order flag. Any other
        ' value falls back to big endian with the MSB0 flag off, the same as BigEndian.
        Select Case aByteOrder
            Case CCommandDataType.eByteOrder.LittleEndian
                aByteOrderLittleEndian = True
                aBitOrderMSB0 = False
            Case CCommandDataType.eByteOrder.LittleEndianBitMSB0
                aByteOrderLittleEndian = True
                aBitOrderMSB0 = True
            Case CCommandDataType.eByteOrder.BigEndian
                aByteOrderLittleEndian = False
                aBitOrderMSB0 = False
            Case CCommandDataType.eByteOrder.BigEndianBitMSB0
                aByteOrderLittleEndian = False
                aBitOrderMSB0 = True
            Case Else
                ' default
                aByteOrderLittleEndian = False
                aBitOrderMSB0 = False
        End Select
    End Sub

#Region "stream r/w functionality"

    ''' <summary>
    ''' Searches the suspended commands in list order and returns the first upload response
    ''' parameter whose ServerKey equals that of aCommandPar. Commands whose status has no response
    ''' data are skipped. Returns Nothing when the list is Nothing, is empty or holds no match.
    ''' </summary>
    Private Function GetSuspendedResponseParameter(ByVal aCommandPar As CCommandParameter) As CCommandParameter
        Dim nIdx1, nIdx2 As Integer
        Dim pCurCmd As CCommand
        Dim pCurResp As CCommandParameter

        If Not m_SuspendedCommandList Is Nothing Then
            For nIdx1 = 0 To m_SuspendedCommandList.Count - 1
                pCurCmd = m_SuspendedCommandList.[Me](nIdx1)
                If pCurCmd.Status.HasResponseData Then
                    ' Responses are taken with download False, that is, the values the suspended
                    ' command read from the device.
                    For nIdx2 = 0 To pCurCmd.ResponseCount(False) - 1
                        pCurResp = pCurCmd.GetResponse(False, nIdx2)
                        If aCommandPar.ServerKey = pCurResp.ServerKey Then
                            Return pCurResp
                        End If
                    Next ' nIdx2
                End If
            Next ' nIdx1
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Resets the bit cursor so a pass never inherits a half-filled byte from an earlier request or
    ''' response.
    ''' </summary>
    Private Sub InitReadWrite()
        m_nCurBits = 0
        m_nCurBitsPos = 0
    End Sub

    ' Writes the current value of the given paramter to the given write stream
    Private Function WriteParValueToStream(ByVal commandPar As CCommandParameter, ByVal RequestIndex As Integer, ByVal writeStream As CRTByteStream, ByVal aDownload As Boolean) As Boolean
        ' Returns True after encoding the value, or False on any failure, with
        ' commandPar.ConversionError telling which failure occurred. The Finally block traces
        ' success or failure from that error code.
        Dim pParValue As Object = Nothing
        Try
            Try
                ' Get parameter value to be written
                If commandPar.IsConstant Then
                    ' Constants write their fixed value; other parameters write their current
                    ' device value.
                    pParValue = commandPar.ConstantValue
                Else
                    pParValue = commandPar.DeviceValue
                End If

                ' If value is empty, then throw conversion error
                If pParValue Is CProcessValue.Empty Then
                    commandPar.ConversionError = CCommandParameter.ConvertErrorType.ParValueEmpty
                    If commandPar.IsConstant Then
                        m_RtContext.Tracer.ReportMessage("Value of constant is empty, can not be written.", ITracer.RTSeverity.Error)
                    Else
                        m_RtContext.Tracer.ReportMessage(String.Format("Value of parameter '{0}' is empty, can not be written.", commandPar.ServerKey), ITracer.RTSeverity.Error)
                    End If
                    Return False
                End If

            Catch exc As Exception
                ' Reading the value itself threw. This is reported separately from a failed
                ' encoding further down.
                commandPar.ConversionError = CCommandParameter.ConvertErrorType.ReadAccessParValueFailed
                If commandPar.IsConstant Then
                    m_RtContext.Tracer.ReportMessage("Accessing to constant failed.", ITracer.RTSeverity.Error)
                Else
                    m_RtContext.Tracer.ReportMessage(String.Format("Accessing to value of parameter '{0}' failed.", commandPar.ServerKey), ITracer.RTSeverity.Error)
                End If
                Return False
            End Try

            ' Get byte and bit order flags from data type 
            With commandPar.DataType
                Dim bByteOrdLittleEndian As Boolean
                Dim bBitOrdMSB0 As Boolean
                TransformByteOrderType(.ByteOrder, bByteOrdLittleEndian, bBitOrdMSB0)

                Select Case .DeviceType
                    ' No data type writes nothing but still counts as success.
                    Case CCommandDataType.eDataType.eNoDataType

                    Case CCommandDataType.eDataType.eBit
                        Dim nIdx As Integer = 0
                        Dim nBitValue As Long = 0

                        nBitValue = Convert.ToInt64(pParValue)

                        ' Range check: a field of BitSizeOf bits holds 0 to 2^BitSizeOf - 1, so
                        ' with 3 bits a value of 8 is rejected.
                        If nBitValue >= 2 ^ .BitSizeOf Then
                            commandPar.ConversionError = CCommandParameter.ConvertErrorType.ValueNotIntegerType
                            Return False
                        End If

                        ' Packs the value, lowest bits first, into the current byte starting at
                        ' m_nCurBitsPos, writing out each byte that fills up. Example: a 3-bit
                        ' value 5 at position 0 leaves m_nCurBits 5 and position 3. A following
                        ' 2-bit value 2 ORs in 2<<3=16, giving 21 at position 5. A 10-bit value
                        ' 0x3FF at position 0 writes 0xFF, then keeps 3 in a new byte at position
                        ' 2.
                        Do
                            ' And binds tighter than Or here, so only the shifted value is masked
                            ' to 8 bits before it is merged into the current byte.
                            m_nCurBits = CByte(m_nCurBits Or ((nBitValue >> nIdx) << m_nCurBitsPos) And &HFF)
                            nIdx += 8 - m_nCurBitsPos
                            If .BitSizeOf <= nIdx Then
                                m_nCurBitsPos = 8 - (nIdx - .BitSizeOf)
                                Exit Do
                            End If
                            writeStream.WriteUI1(CByte(m_nCurBits), False)
                            m_nCurBitsPos = 0
                            m_nCurBits = 0
                        Loop

                        ' The partial byte is flushed after the last request or before a non-bit
                        ' request. As a result only adjacent bit fields share bytes, and a non-bit
                        ' value always starts on a fresh byte.
                        If RequestIndex + 1 >= m_Command.RequestCount(aDownload) OrElse Not m_Command.GetRequest(aDownload, RequestIndex + 1).DataType.IsBitType Then
                            writeStream.WriteUI1(CByte(m_nCurBits), False)
                            m_nCurBitsPos = 0
                            m_nCurBits = 0
                        End If

                    Case CCommandDataType.eDataType.eI1
                        ' Signed byte values pass through Int16 before WriteI1, and only the bit
                        ' order flag applies to a single byte.
                        writeStream.WriteI1(Convert.ToInt16(pParValue), bBitOrdMSB0)

                    Case CCommandDataType.eDataType.eI2
                        writeStream.WriteI2(Convert.ToInt16(pParValue), bByteOrdLittleEndian, bBitOrdMSB0)

                    Case CCommandDataType.eDataType.eI3
                        writeStream.WriteI3(Convert.ToInt32(pParValue), bByteOrdLittleEndian, bBitOrdMSB0)

                    Case CCommandDataType.eDataType.eI4
                        writeStream.WriteI4(Convert.ToInt32(pParValue), bByteOrdLittleEndian, bBitOrdMSB0)

                    Case CCommandDataType.eDataType.eUI1
                        writeStream.WriteUI1(Convert.ToByte(pParValue), bBitOrdMSB0)

                    Case CCommandDataType.eDataType.eUI2
                        ' Unsigned values are converted to a wider signed type so their full range
                        ' fits: UI2 and UI3 go through Int32, UI4 through Int64.
                        writeStream.WriteUI2(Convert.ToInt32(pParValue), bByteOrdLittleEndian, bBitOrdMSB0)

                    Case CCommandDataType.eDataType.eUI3
                        writeStream.WriteUI3(Convert.ToInt32(pParValue), bByteOrdLittleEndian, bBitOrdMSB0)

                    Case CCommandDataType.eDataType.eUI4
                        writeStream.WriteUI4(Convert.ToInt64(pParValue), bByteOrdLittleEndian, bBitOrdMSB0)

                    Case CCommandDataType.eDataType.eFloat
                        writeStream.WriteSingle(Convert.ToSingle(pParValue), bByteOrdLittleEndian, bBitOrdMSB0)

                    Case CCommandDataType.eDataType.eDouble
                        writeStream.WriteDouble(Convert.ToDouble(pParValue), bByteOrdLittleEndian, bBitOrdMSB0)

                    Case CCommandDataType.eDataType.eDateAndTime
                        ' Date values travel as strings in the RFC1123 pattern, parsed with the
                        ' invariant culture. A string in any other format makes ParseExact throw,
                        ' which ends as CommandParWriteFailed.
                        Dim pDate As DateTime = _
                            DateTime.ParseExact(Convert.ToString(pParValue), DateTimeFormatInfo.CurrentInfo.RFC1123Pattern, CultureInfo.InvariantCulture)

                        WriteDateToStream(writeStream, pDate)

                    Case CCommandDataType.eDataType.eString
                        ' At most one of the three flags is true, chosen by StringAttr. Fixed
                        ' length sets padding, and the two variable-length kinds set the
                        ' truncate/trim flag. Only the trailing-blank kind uses a space instead of
                        ' vbNullChar as the fill character.
                        Dim bPad As Boolean = (.StringAttr = CCommandDataType.eStringAttr.eFixedLen)
                        Dim bTruncate As Boolean = (.StringAttr = CCommandDataType.eStringAttr.eVarLenTillZeroChar)
                        Dim bTrim As Boolean = (.StringAttr = CCommandDataType.eStringAttr.eVarLenTrailingLZ)

                        ' WriteString returning False is treated as the string not fitting into
                        ' SizeOf bytes.
                        If Not writeStream.WriteString(Convert.ToString(pParValue), _
                                                       TransformEncodingType(.Encoding), .SizeOf, bPad, bTruncate Or bTrim, CChar(IIf(bTrim, " ", vbNullChar)), True) Then
                            commandPar.ConversionError = CCommandParameter.ConvertErrorType.StringLargerThanMaxSize
                            Return False
                        End If

                    Case CCommandDataType.eDataType.eHexstring
                        ' Two hex characters per byte: with SizeOf 4, up to 8 characters are
                        ' accepted and a ninth is rejected before any conversion.
                        If Convert.ToString(pParValue).Length > (.SizeOf * 2) Then
                            commandPar.ConversionError = CCommandParameter.ConvertErrorType.StringLargerThanMaxSize
                            Return False
                        Else
                            Dim aByteArray As Byte() = CRTConvStr.HexStrToByteArray(Convert.ToString(pParValue), True)

                            ' For MSB0 bit order the bytes are converted before writing, and the
                            ' read side applies the same call after reading.
                            If bBitOrdMSB0 Then CRTByteStream.LSBToMSB(aByteArray)

                            writeStream.WriteBytes(aByteArray, .SizeOf)
                        End If

                End Select
            End With

            ' Reached only when encoding succeeded; marks the parameter as just written.
            commandPar.TouchTimeStamp()

        Catch exc As Exception
            ' Any other exception during encoding, such as Convert rejecting the value, is
            ' reported as CommandParWriteFailed.
            commandPar.ConversionError = CCommandParameter.ConvertErrorType.CommandParWriteFailed
            Return False
        Finally
            ' Runs on every exit path, including the early Return False statements, so each
            ' attempted write is traced with its value.
            If commandPar.ConversionError = CCommandParameter.ConvertErrorType.NoConversion Then
                If commandPar.IsConstant Then
                    m_RtContext.Tracer.ReportMessage(String.Format("Value='{0}' for constant was written to request stream.", Convert.ToString(pParValue)), ITracer.RTSeverity.Normal)
                Else
                    m_RtContext.Tracer.ReportMessage(String.Format("Value='{0}' for parameter '{1}' was written to request stream.", Convert.ToString(pParValue), commandPar.ServerKey), ITracer.RTSeverity.Normal)
                End If
            Else
                If commandPar.IsConstant Then
                    m_RtContext.Tracer.ReportMessage(String.Format("Writing constant with value '{0}' to request stream failed.", Convert.ToString(pParValue)), ITracer.RTSeverity.Error)
                Else
                    m_RtContext.Tracer.ReportMessage(String.Format("Writing parameter '{0}' with value '{1}' to request stream failed.", commandPar.ServerKey, Convert.ToString(pParValue)), ITracer.RTSeverity.Error)
                End If
            End If
        End Try

        Return True
    End Function

    ' Reads the value for the given paramter from the given read stream
    Private Function ReadParValueFromStream(ByVal commandPar As CCommandParameter, ByVal ResponseIndex As Integer, ByVal readStream As CRTByteStream, ByVal aDownload As Boolean) As Boolean
        ' Returns False for a Nothing stream without touching the parameter. Otherwise it decodes
        ' one value at the current stream position and stores it unless it is excluded. On failure
        ' it returns False with ConversionError set.
        Dim nStreamOffset As Int32
        Dim pParValue As Object = Nothing

        If readStream Is Nothing Then Return False

        Try
            Try
                ' The start offset is kept so the error handler can tell a truncated stream from a
                ' malformed value.
                nStreamOffset = readStream.Position

                With commandPar.DataType
                    Dim bByteOrdLittleEndian As Boolean
                    Dim bBitOrdMSB0 As Boolean
                    TransformByteOrderType(.ByteOrder, bByteOrdLittleEndian, bBitOrdMSB0)

                    Select Case .DeviceType
                        Case CCommandDataType.eDataType.eNoDataType

                        Case CCommandDataType.eDataType.eBit
                            Dim nIdx As Integer = 0
                            Dim nBitValue As Long = 0

                            ' Mirrors the packing in WriteParValueToStream: a new byte is read
                            ' only when the position is 0, and bits are taken from the position
                            ' upward. Example: byte 21 at position 0 gives a 3-bit value of 21 And
                            ' 7 = 5 and moves to position 3. A following 2-bit field takes (21>>3)
                            ' And 3 = 2 and leaves position 5.
                            Do
                                If m_nCurBitsPos = 0 Then m_nCurBits = readStream.ReadUI1(False)
                                nBitValue = nBitValue Or (((m_nCurBits >> m_nCurBitsPos) << nIdx) And (2 ^ .BitSizeOf) - 1)
                                nIdx += 8 - m_nCurBitsPos
                                If .BitSizeOf <= nIdx Then
                                    m_nCurBitsPos = 8 - (nIdx - .BitSizeOf)
                                    Exit Do
                                End If
                                m_nCurBitsPos = 0
                                m_nCurBits = 0
                            Loop

                            pParValue = nBitValue

                            ' Leaving a run of bit fields discards the rest of the current byte,
                            ' so the next non-bit value starts at the following byte.
                            If ResponseIndex + 1 >= m_Command.ResponseCount(aDownload) OrElse Not m_Command.GetResponse(aDownload, ResponseIndex + 1).DataType.IsBitType Then
                                m_nCurBitsPos = 0
                                m_nCurBits = 0
                            End If

                        Case CCommandDataType.eDataType.eI1
                            pParValue = readStream.ReadI1(bBitOrdMSB0)

                        Case CCommandDataType.eDataType.eI2
                            pParValue = readStream.ReadI2(bByteOrdLittleEndian, bBitOrdMSB0)

                        Case CCommandDataType.eDataType.eI3
                            pParValue = readStream.ReadI3(bByteOrdLittleEndian, bBitOrdMSB0)

                        Case CCommandDataType.eDataType.eI4
                            pParValue = readStream.ReadI4(bByteOrdLittleEndian, bBitOrdMSB0)

                        Case CCommandDataType.eDataType.eUI1
                            pParValue = readStream.ReadUI1(bBitOrdMSB0)

                        Case CCommandDataType.eDataType.eUI2
                            pParValue = readStream.ReadUI2(bByteOrdLittleEndian, bBitOrdMSB0)

                        Case CCommandDataType.eDataType.eUI3
                            pParValue = readStream.ReadUI3(bByteOrdLittleEndian, bBitOrdMSB0)

                        Case CCommandDataType.eDataType.eUI4
                            pParValue = readStream.ReadUI4(bByteOrdLittleEndian, bBitOrdMSB0)

                        Case CCommandDataType.eDataType.eFloat
                            pParValue = readStream.ReadSingle(bByteOrdLittleEndian, bBitOrdMSB0)

                        Case CCommandDataType.eDataType.eDouble
                            pParValue = readStream.ReadDouble(bByteOrdLittleEndian, bBitOrdMSB0)

                        Case CCommandDataType.eDataType.eDateAndTime
                            Dim pDate As DateTime = ReadDateFromStream(readStream)
                            ' Converted to an RFC1123 string with the invariant culture, the same
                            ' format the write side parses.
                            pParValue = pDate.ToString(DateTimeFormatInfo.CurrentInfo.RFC1123Pattern, CultureInfo.InvariantCulture)

                        Case CCommandDataType.eDataType.eString
                            Dim bPad As Boolean = (.StringAttr = CCommandDataType.eStringAttr.eFixedLen)
                            Dim bTruncate As Boolean = (.StringAttr = CCommandDataType.eStringAttr.eVarLenTillZeroChar)
                            Dim bTrim As Boolean = (.StringAttr = CCommandDataType.eStringAttr.eVarLenTrailingLZ)

                            ' Any of the three string kinds enables trimming on read, with a space
                            ' as the trim character only for the trailing-blank kind.
                            pParValue = readStream.ReadString(TransformEncodingType(.Encoding), .SizeOf, bPad Or bTruncate Or bTrim, _
                                                              CChar(IIf(bTrim, " ", vbNullChar)), True, True)

                        Case CCommandDataType.eDataType.eHexstring
                            Dim aByteArray As Byte() = readStream.ReadBytes(.SizeOf)

                            If bBitOrdMSB0 Then CRTByteStream.LSBToMSB(aByteArray)

                            pParValue = CRTConvStr.ByteArrayToHexStr(aByteArray)

                    End Select
                End With

                ' The value is set to the parameter unless it is a constant or
                ' a not requested parameter in download mode
                Try
                    ' Both conditions are evaluated because And is used. Constants, and
                    ' non-requested parameters in download mode, are read past but keep their
                    ' values. For eNoDataType pParValue stays Nothing and is still assigned.
                    If Not (Me.DownloadMode And commandPar.NotRequested) And Not commandPar.IsConstant Then
                        commandPar.DeviceValue = pParValue
                        commandPar.TouchTimeStamp()
                    End If
                Catch exc As Exception
                    ' The parameter rejected the decoded value. This is reported separately from
                    ' errors in the stream itself.
                    commandPar.ConversionError = CCommandParameter.ConvertErrorType.DeviceValueNotAcceptedByPar
                    m_RtContext.Tracer.ReportMessage(String.Format("Setting value='{0}' to parameter '{1}' failed.", Convert.ToString(pParValue), commandPar.ServerKey), ITracer.RTSeverity.Error)
                    Return False
                End Try
            Catch exc As Exception
                ' Set error code if value is too short for variable
                If commandPar.DataType.SizeOf > 0 And (readStream.Size - nStreamOffset) < commandPar.DataType.SizeOf Then
                    ' A fixed-size type with fewer bytes left than SizeOf counts as too short. For
                    ' example, SizeOf 4 at offset 8 of a 10-byte stream leaves 2 bytes and gives
                    ' ReceivedValueTooShort; any other exception gives
                    ' InvalidValueInReceivedStream.
                    commandPar.ConversionError = CCommandParameter.ConvertErrorType.ReceivedValueTooShort
                Else
                    ' Conversion error when read value is invalid for datatype (could be read access violation also)
                    commandPar.ConversionError = CCommandParameter.ConvertErrorType.InvalidValueInReceivedStream
                End If
                Return False
            End Try
        Finally
            ' Traces the outcome: too-short responses are warnings, other failures are errors, and
            ' an invalid date gets its own message.
            If commandPar.ConversionError = CCommandParameter.ConvertErrorType.NoConversion Then
                If commandPar.IsConstant Then
                    m_RtContext.Tracer.ReportMessage(String.Format("The device responded with value'{0}' for a constant.", Convert.ToString(pParValue)), ITracer.RTSeverity.Normal)
                Else
                    m_RtContext.Tracer.ReportMessage(String.Format("The device responded with value='{0}' for parameter '{1}'.", Convert.ToString(pParValue), commandPar.ServerKey), ITracer.RTSeverity.Normal)
                End If
            Else
                If commandPar.ConversionError = CCommandParameter.ConvertErrorType.ReceivedValueTooShort Then
                    If commandPar.IsConstant Then
                        m_RtContext.Tracer.ReportMessage("The device responded with too few bytes for a constant!", ITracer.RTSeverity.Warning)
                    Else
                        m_RtContext.Tracer.ReportMessage(String.Format("The device responded with too few bytes for parameter '{0}'!", commandPar.ServerKey), ITracer.RTSeverity.Warning)
                    End If
                Else
                    If commandPar.IsConstant Then
                        m_RtContext.Tracer.ReportMessage("The device responded with an invalid value for a constant.", ITracer.RTSeverity.Error)
                    ElseIf commandPar.DataType.DeviceType = CCommandDataType.eDataType.eDateAndTime Then
                        m_RtContext.Tracer.ReportMessage(String.Format("The device responded with an invalid date for parameter '{0}'.", commandPar.ServerKey), ITracer.RTSeverity.Error)
                    Else
                        m_RtContext.Tracer.ReportMessage(String.Format("The device responded with an invalid value for parameter '{0}'.", commandPar.ServerKey), ITracer.RTSeverity.Error)
                    End If
                End If
            End If
        End Try

        Return True
    End Function

    ' Writes the value of command request in a byte stream to be written
    Protected Overloads Function WriteCommandRequestsToStream(ByRef aWriteStream As CRTByteStream, ByVal aDownload As Boolean, _
                                                              ByVal aForbidEmptyWriteStreams As Boolean) As Boolean
        ' On success aWriteStream is replaced by a new stream holding all request values in order.
        ' On any failure it is left as passed in and False is returned.
        Dim nIdx As Integer
        Dim writeStream As CRTByteStream

        ' The returned byte stream is initialized - the argument is not regarded
        writeStream = New CRTByteStream

        ' Homogeneous initialization for reading/writing of command parameters
        InitReadWrite()

        ' Events from a previous write are dropped, so only this request's download values get
        ' reported.
        m_AuditTrailEvents = Nothing

        Dim pIsSuspended As Boolean
        Dim pCommParSusp As CCommandParameter
        Dim pAudTrlEvt As CRTAuditTrail.CRTAuditTrailVariableEvent

        ' Write value of request parameters to stream - only valid for command requests
        ' If respective command is concerned to be executed as suspended command, then 
        ' parameter value is gotten from original command's response if available. In that
        ' case the value in stream is written from that parameter value
        For nIdx = 0 To m_Command.RequestCount(aDownload) - 1
            pIsSuspended = False
            ' By default the request parameter itself is written.
            pCommParSusp = m_Command.GetRequest(aDownload, nIdx)

            ' In case of downloading parameter value of a suspended command, the command parameter is gotten 
            ' from command response if possible
            If DownloadMode AndAlso pCommParSusp.NotRequested AndAlso Not pCommParSusp.IsConstant Then
                ' The substitute is the suspended command's response parameter with the same
                ' ServerKey, so its last read value is written instead of the request's own value.
                pCommParSusp = GetSuspendedResponseParameter(pCommParSusp)

                pIsSuspended = True

                ' If the response parameter is not available, then stop the execution of write transaction
                If pCommParSusp Is Nothing Then
                    ' The request parameter is fetched again for the message because pCommParSusp
                    ' is now Nothing.
                    m_RtContext.LogErrorMessage(String.Format(GetDictonaryText("Comm.cannot_read_or_evaluate_susp_par_x"), m_Command.GetRequest(aDownload, nIdx).ServerKey))
                    Return False
                End If
            End If

            ' A single failing parameter aborts the whole request, and that parameter's
            ' ConversionError holds the reason.
            If Not WriteParValueToStream(pCommParSusp, nIdx, writeStream, aDownload) Then _
                Return False

            ' Create audit trail event in case of download, if the respective parameter is not of a suspended command
            If DownloadMode And Not pIsSuspended Then
                ' Each directly written download parameter yields one device-target event carrying
                ' its new value as a string. Values substituted from suspended commands produce no
                ' event.
                pAudTrlEvt = New CRTAuditTrail.CRTAuditTrailVariableEvent(pCommParSusp.ServerKey, CRTAuditTrail.RTAuditTrailEventTarget.RTParDevice)
                If pCommParSusp.IsConstant Then
                    pAudTrlEvt.NewValue = Convert.ToString(pCommParSusp.ConstantValue)
                Else
                    pAudTrlEvt.NewValue = Convert.ToString(pCommParSusp.DeviceValue)
                End If
                If m_AuditTrailEvents Is Nothing Then m_AuditTrailEvents = New ArrayList
                m_AuditTrailEvents.Add(pAudTrlEvt)
            End If
        Next ' nIdx

        ' An empty stream is an error only when the caller forbids it, for example when every
        ' request parameter is eNoDataType.
        If aForbidEmptyWriteStreams AndAlso writeStream.Size = 0 Then
            m_RtContext.LogErrorMessage(String.Format(GetDictonaryText("Comm.write_stream_empty"), m_Command.Address.ToString))
            Return False
        End If

        ' Put the bytes written to the write stream in the given write stream
        aWriteStream = writeStream

        m_RtContext.Tracer.ReportMessage(String.Format("Request stream='{0}' for command '{1}' was created.", CRTConvStr.ByteArrayToHexStr(writeStream.Bytes), m_Command.Address.ToString), ITracer.RTSeverity.Normal)
        Return True
    End Function

    ' Reads the values of command responses from a byte stream
    Protected Overloads Function EvaluateCommandResponsesFromStream(ByVal readStream As CRTByteStream, ByVal aDownload As Boolean, ByVal aForceEvaluationForDownloads As Boolean) As Boolean
        ' Counter of retries in case of busy response
        Static nBusyRetryCounter As Integer = 0
        Dim nIdx As Integer
        Dim commandPar As CCommandParameter
        Dim bByteNotAligned As Boolean

        ' Retry in case of busy response until retry count is reached
        If m_Command.ResponseCode.[Class] = CProcessTagErrorCode.eClass.eBusy Then
            ' nBusyRetryCounter is a Static local, so it persists across calls on this instance
            ' and counts consecutive busy responses. With BusyRetryCount 3, busy responses one to
            ' three repeat the transaction after BusyRetryDelay ms and return True without
            ' evaluating. A fourth consecutive busy response falls through, resets the counter and
            ' is evaluated like any other.
            nBusyRetryCounter = nBusyRetryCounter + 1
            If nBusyRetryCounter <= BusyRetryCount Then
                m_RtContext.Communicator.RepeatCurrentTransaction(BusyRetryDelay)
                Return True
            End If
        End If
        ' Reset retry counter after retry count is reached or response was not busy
        nBusyRetryCounter = 0

        ' Pending audit events are reported only once a response is not being retried as busy,
        ' then cleared so they are reported a single time.
        If m_AuditTrailEvents IsNot Nothing Then
            m_RtContext.AuditTrail.OnEvents(m_AuditTrailEvents.ToArray(GetType(CRTAuditTrail.CRTAuditTrailEvent)))
            m_AuditTrailEvents = Nothing
        End If

        ' Evaluate command response only if write transaction is not concerned, or if that is concerned 
        ' and evaluation for download values is forced
        If Not aDownload OrElse aForceEvaluationForDownloads Then
            ' Read responses only if command has response data - only for command responses
            If m_Command.Status.HasResponseData Then
                ' If no read stream is given, create an empty one
                If readStream Is Nothing Then
                    readStream = New CRTByteStream
                End If
                m_RtContext.Tracer.ReportMessage(String.Format("Response stream='{0}' for command '{1}' will be evaluated.", CRTConvStr.ByteArrayToHexStr(readStream.Bytes), m_Command.Address.ToString), ITracer.RTSeverity.Normal)

                ' Read response parameters from stream - only valid for command responses
                InitReadWrite()

                For nIdx = 0 To m_Command.ResponseCount(aDownload) - 1
                    commandPar = m_Command.GetResponse(aDownload, nIdx)
                    ' m_nCurBitsPos is an Integer used as a Boolean here: any nonzero position
                    ' means bits of the current byte are still pending.
                    bByteNotAligned = (commandPar.DataType.DeviceType = CCommandDataType.eDataType.eBit) AndAlso m_nCurBitsPos

                    ' If the stream is already read completely and its size is valid, then
                    ' set "no value read from stream" conversion error code, else read value from stream
                    If readStream.Size = readStream.Position AndAlso m_Command.IsValidSize(aDownload, readStream.Position) AndAlso Not bByteNotAligned Then
                        ' When the stream is exhausted at a size the command accepts, the
                        ' remaining responses are marked as not received instead of failing, which
                        ' allows shorter valid responses. A pending bit byte still forces a read.
                        commandPar.ConversionError = CCommandParameter.ConvertErrorType.NoValueReadFromStream
                    Else
                        ' The first parameter that fails to read ends evaluation with False, and
                        ' later parameters are left untouched.
                        If Not ReadParValueFromStream(commandPar, nIdx, readStream, aDownload) Then Return False
                    End If
                Next ' nIdx
            End If
        End If
        Return True
    End Function

#End Region


    ' Get text from dictionary for error code
    Protected Function GetDictonaryText(ByVal astrKey As String) As String
        ' CType throws if the data model is not a CDtmDataModel.
        Return CType(m_RtContext.DataModel, CDtmDataModel).GetDictonaryText(astrKey)
    End Function

    ' Get text from dictionary for communication error code
    Protected Function GetCommErrorText(ByVal aCommErr As Integer) As String
        ' Maps the error code to a dictionary key through CCommErrorTable, then the key to text.
        Return GetDictonaryText(CCommErrorTable.GetCommErrorKey(aCommErr))
    End Function

    ' Transform encoding information from parameter to byte stream coding type
    Protected Overridable Function TransformEncodingType(ByVal aEncoding As CCommandDataType.eStringEncoding) As CRTByteStream.RTByteStreamStringCoding
        ' Overridable so a protocol can map encodings differently. Here ePacked5 and any unknown
        ' encoding map to ASCII, eUTF16 to Unicode, eSGML to UTF-8 and eUTF32 to UTF-32.
        Select Case aEncoding
            Case CCommandDataType.eStringEncoding.ePacked5
                Return CRTByteStream.RTByteStreamStringCoding.RTAsciiString
            Case CCommandDataType.eStringEncoding.eUTF16
                Return CRTByteStream.RTByteStreamStringCoding.RTUnicodeString
            Case CCommandDataType.eStringEncoding.eSGML
                Return CRTByteStream.RTByteStreamStringCoding.RTUTF8String
            Case CCommandDataType.eStringEncoding.eUTF32
                Return CRTByteStream.RTByteStreamStringCoding.RTUTF32String
            Case Else
                Return CRTByteStream.RTByteStreamStringCoding.RTAsciiString
        End Select
    End Function

End Class
