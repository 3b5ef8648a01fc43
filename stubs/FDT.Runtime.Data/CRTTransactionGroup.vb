' Stand-in for the outside assembly MIDETRA.DTM.FDT.Runtime: transaction groups, the whole-data-set up/download group and single transactions.
Namespace MIDETRA.DTM.FDT.Runtime

    Public Class CRTTransactionGroup

        Public Enum RTTransactionGroupStatus
            RTGroupOk
            ComSucceed
            ComRetriesExceeded
            ComRejected
            ComAborted
        End Enum

        Protected ReadOnly m_RTContext As CRTContext
        Private m_GroupId As String = String.Empty
        Private m_Transactions As CRTTransaction() = New CRTTransaction() {}
        Private m_nCurrent As Integer
        Private m_nRetries As Integer
        Private m_Listener As IRTProgress
        Private m_ExtraData As Object
        Private m_LastResultStatus As RTTransactionGroupStatus = RTTransactionGroupStatus.RTGroupOk

        Public Sub New(ByVal aRTContext As CRTContext)
            m_RTContext = aRTContext
        End Sub

        Public ReadOnly Property GroupId() As String
            Get
                Return m_GroupId
            End Get
        End Property

        Public Sub AssignGroupId(ByVal aGroupId As String)
            m_GroupId = aGroupId
        End Sub

        ''' <summary>
        ''' ComSucceed when every transaction went through; else the last failure: ComRejected
        ''' (the command refused the answer), ComRetriesExceeded (no answer after the retries),
        ''' ComAborted (the channel aborted or the run was canceled).
        ''' </summary>
        Public ReadOnly Property LastResultStatus() As RTTransactionGroupStatus
            Get
                Return m_LastResultStatus
            End Get
        End Property

        ''' <summary>
        ''' Takes the list's commands as transactions, in list order, and starts sending them;
        ''' the listener gets progress after each and the finish with aExtraData. False when the
        ''' communicator refuses (the group keeps its transactions) or the first request cannot
        ''' be sent.
        ''' </summary>
        Protected Function Run(ByVal aCommandList As Comm.IRTCommandList, ByVal aListener As IRTProgress, ByVal aExtraData As Object) As Boolean
            Dim lTransactions As New System.Collections.Generic.List(Of CRTTransaction)
            Dim lCommand As Comm.IRTCommand = Nothing
            Dim lbDownload As Boolean
            aCommandList.First(lCommand, lbDownload)
            While lCommand IsNot Nothing
                lTransactions.Add(New CRTTransaction(lCommand, lbDownload))
                aCommandList.NextElement(lCommand, lbDownload)
            End While
            Dim lRun As CRTTransaction() = lTransactions.ToArray()
            If Not m_RTContext.Communicator.Start(Me, lRun) Then Return False
            m_Transactions = lRun
            m_Listener = aListener
            m_ExtraData = aExtraData
            m_nCurrent = 0
            m_nRetries = 0
            m_LastResultStatus = RTTransactionGroupStatus.ComSucceed
            If m_Transactions.Length > 0 AndAlso Not m_RTContext.Communicator.Send(m_Transactions(0), m_RTContext) Then
                m_RTContext.Communicator.Finished()
                Return False
            End If
            If m_Transactions.Length = 0 Then Finish()
            Return True
        End Function

        ''' <summary>
        ''' The answer to the current transaction: no answer is sent again up to the
        ''' communicator's CommunicationErrorRetries; an answer goes to the command, which may ask
        ''' for it to be repeated (busy). A failure ends the run unless the communicator's
        ''' ErrorBehavior is ProceedOnError.
        ''' </summary>
        Friend Sub OnResponse(ByVal aInvokeId As String, ByVal aData As Byte())
            Dim lTransaction As CRTTransaction = m_Transactions(m_nCurrent)
            If aInvokeId <> lTransaction.InvokeId Then Return
            Dim lbOk As Boolean
            If aData Is Nothing Then
                m_nRetries += 1
                If m_nRetries <= m_RTContext.Communicator.CommunicationErrorRetries Then
                    SendCurrent()
                    Return
                End If
                lTransaction.StatusCode = CRTTransaction.RTTransactionStatusCode.RTStatusMessageResponseTimeOutError
                lTransaction.Command.CommError = Comm.CRTCommPacket.RTCommErrorCode.cecTimeout
                m_LastResultStatus = RTTransactionGroupStatus.ComRetriesExceeded
            Else
                lbOk = lTransaction.Command.EvaluateTransactionResponse(m_RTContext, New Comm.CRTCommPacket(aData), lTransaction.Download)
                Dim lnDelay As Integer = m_RTContext.Communicator.TakeRepeat()
                If lnDelay >= 0 Then
                    System.Threading.Thread.Sleep(lnDelay)
                    SendCurrent()
                    Return
                End If
                If Not lbOk Then m_LastResultStatus = RTTransactionGroupStatus.ComRejected
            End If
            m_nCurrent += 1
            m_nRetries = 0
            If m_Listener IsNot Nothing Then m_Listener.OnProcessProgress(m_GroupId, CShort(100 * m_nCurrent \ m_Transactions.Length), m_ExtraData)
            If m_nCurrent >= m_Transactions.Length OrElse (Not lbOk AndAlso m_RTContext.Communicator.ErrorBehavior <> CRTCommunicator.RTCommunicationErrorBehavior.ProceedOnError) Then
                Finish()
            Else
                SendCurrent()
            End If
        End Sub

        Private Sub SendCurrent()
            If Not m_RTContext.Communicator.Send(m_Transactions(m_nCurrent), m_RTContext) Then
                m_Transactions(m_nCurrent).StatusCode = CRTTransaction.RTTransactionStatusCode.RTStatusMessageSendingError
                m_LastResultStatus = RTTransactionGroupStatus.ComRejected
                Finish()
            End If
        End Sub

        ''' <summary>
        ''' Ends the run: the transaction not answered yet and the ones not sent count as aborted.
        ''' </summary>
        Friend Sub OnAbort()
            For lIndex As Integer = m_nCurrent To m_Transactions.Length - 1
                m_Transactions(lIndex).StatusCode = CRTTransaction.RTTransactionStatusCode.RTStatusOperationAbortedError
            Next
            m_LastResultStatus = RTTransactionGroupStatus.ComAborted
            Finish()
        End Sub

        Protected Overridable Sub Finish()
            EndAuditSequence()
            m_RTContext.Communicator.Finished()
            If m_Listener IsNot Nothing Then m_Listener.OnProcessFinished(m_GroupId, m_ExtraData)
        End Sub

        ''' <summary>
        ''' RTGroupOk when the communicator has a connection to the device, else ComRejected.
        ''' </summary>
        Public Function OpenConnection() As RTTransactionGroupStatus
            If m_RTContext.Communicator.OpenConnection() Then Return RTTransactionGroupStatus.RTGroupOk
            Return RTTransactionGroupStatus.ComRejected
        End Function

        Private m_Requests As Comm.IRTCommandList
        Private m_strAuditSequence As String

        Public Function AddRequests(ByVal aCommandList As Comm.IRTCommandList) As RTTransactionGroupStatus
            m_Requests = aCommandList
            Return RTTransactionGroupStatus.RTGroupOk
        End Function

        ''' <summary>
        ''' Runs the added requests. The listener gets progress and the finish with aExtraData.
        ''' An audit trail text opens a sequence of that text in the frame's audit trail until
        ''' the run ends. ComRejected when the run does not start.
        ''' </summary>
        Public Function ExecuteRequests(ByVal aListener As IRTProgress, ByVal aExtraData As Object, _
                                        ByVal abOpenConnection As Boolean, ByVal abCloseConnection As Boolean, _
                                        ByVal abUpdateGui As Boolean, ByVal abReadBack As Boolean, _
                                        ByVal aAuditTrailText As String) As RTTransactionGroupStatus
            If Not String.IsNullOrEmpty(aAuditTrailText) Then m_strAuditSequence = m_RTContext.AuditTrail.StartSequence(aAuditTrailText, CRTAuditTrail.RTAuditTrailEventType.Write, CRTAuditTrail.RTAuditTrailEventTarget.RTParDevice)
            If Run(m_Requests, aListener, aExtraData) Then Return RTTransactionGroupStatus.RTGroupOk
            EndAuditSequence()
            Return RTTransactionGroupStatus.ComRejected
        End Function

        Private Sub EndAuditSequence()
            If m_strAuditSequence IsNot Nothing Then m_RTContext.AuditTrail.EndSequence(m_strAuditSequence)
            m_strAuditSequence = Nothing
        End Sub

        ''' <summary>
        ''' Ends the group's run, when it is the one running, as aborted.
        ''' </summary>
        Public Sub CancelRequests()
            If m_RTContext.Communicator.IsRunning(Me) Then OnAbort()
        End Sub

        Public Sub RemoveRequests()
            m_Requests = Nothing
        End Sub

        Public Sub Clear()
            m_Requests = Nothing
            m_Transactions = New CRTTransaction() {}
        End Sub

    End Class

    ''' <summary>
    ''' The transaction group that up- or downloads the whole data set.
    ''' </summary>
    Public Class CRTOnlineParameters
        Inherits CRTTransactionGroup

        Public Enum RTOnlineTransactionState
            RTStateUploadParameters = 1
            RTStateValidateUpload
            RTStateDownloadParameters
            RTStateValidateDownload
            RTStateError
        End Enum

        Private m_State As RTOnlineTransactionState
        Private m_bInProcess As Boolean

        Public Sub New(ByVal aRTContext As CRTContext)
            MyBase.New(aRTContext)
        End Sub

        ''' <summary>
        ''' The phase of the last request; RTStateError once a run ended with a failure.
        ''' </summary>
        Public ReadOnly Property OnlineTransactionState() As RTOnlineTransactionState
            Get
                Return m_State
            End Get
        End Property

        Public Function UploadRequest(ByVal aInvokeId As String, ByVal aCommandList As Comm.IRTCommandList, _
                                      ByVal abWithValidate As Boolean, ByVal abShowProgress As Boolean, _
                                      ByVal aListener As IRTProgress, ByVal aExtraData As Object) As Boolean
            Return Request(aInvokeId, aCommandList, If(abWithValidate, RTOnlineTransactionState.RTStateValidateUpload, RTOnlineTransactionState.RTStateUploadParameters), aListener, aExtraData)
        End Function

        Public Function DownloadRequest(ByVal aInvokeId As String, ByVal aCommandList As Comm.IRTCommandList, _
                                        ByVal abWithValidate As Boolean, ByVal abShowProgress As Boolean, _
                                        ByVal aListener As IRTProgress, ByVal aExtraData As Object) As Boolean
            Return Request(aInvokeId, aCommandList, If(abWithValidate, RTOnlineTransactionState.RTStateValidateDownload, RTOnlineTransactionState.RTStateDownloadParameters), aListener, aExtraData)
        End Function

        Private ReadOnly Property IsDownload() As Boolean
            Get
                Return m_State = RTOnlineTransactionState.RTStateDownloadParameters OrElse m_State = RTOnlineTransactionState.RTStateValidateDownload
            End Get
        End Property

        ''' <summary>
        ''' A process runs from the request until EndProcess after its transactions, or until it
        ''' ends with a failure; meanwhile another request is refused and changes nothing of it.
        ''' The DTM hears of its start and, after the listener, of its end (DtmEvent
        ''' ComPlugIn..., True when it succeeded).
        ''' </summary>
        Private Function Request(ByVal aInvokeId As String, ByVal aCommandList As Comm.IRTCommandList, ByVal aState As RTOnlineTransactionState, ByVal aListener As IRTProgress, ByVal aExtraData As Object) As Boolean
            If m_bInProcess Then Return False
            AssignGroupId(aInvokeId)
            m_State = aState
            m_bInProcess = True
            m_RTContext.DtmInterface.DtmEvent(If(IsDownload, CRTDtmInterface.RTDtmEventType.ComPlugInDownloadNotify, CRTDtmInterface.RTDtmEventType.ComPlugInUploadNotify))
            If Run(aCommandList, aListener, aExtraData) Then Return True
            m_bInProcess = False
            m_RTContext.DtmInterface.DtmEvent(If(IsDownload, CRTDtmInterface.RTDtmEventType.ComPlugInDownloadFinishedNotify, CRTDtmInterface.RTDtmEventType.ComPlugInUploadFinishedNotify), False)
            Return False
        End Function

        ''' <summary>
        ''' Ends the running process of that invoke id as aborted; False when none runs.
        ''' </summary>
        Public Function CancelUpDownload(ByVal aInvokeId As String) As Boolean
            If Not m_bInProcess OrElse Not CRTContext.GuidStringsMatch(aInvokeId, GroupId) OrElse Not m_RTContext.Communicator.CommunicationIsBusy Then Return False
            OnAbort()
            Return True
        End Function

        Protected Overrides Sub Finish()
            Dim lEvent As CRTDtmInterface.RTDtmEventType = If(IsDownload, CRTDtmInterface.RTDtmEventType.ComPlugInDownloadFinishedNotify, CRTDtmInterface.RTDtmEventType.ComPlugInUploadFinishedNotify)
            Dim lbSucceeded As Boolean = (LastResultStatus = RTTransactionGroupStatus.ComSucceed)
            If Not lbSucceeded Then
                m_State = RTOnlineTransactionState.RTStateError
                m_bInProcess = False
            End If
            MyBase.Finish()
            m_RTContext.DtmInterface.DtmEvent(lEvent, lbSucceeded)
        End Sub

        ''' <summary>
        ''' Ends the up/download process once its transactions have ended (while they run, an
        ''' EndProcess, e.g. of a refused request, leaves it); called by name through the DTM
        ''' interface's queue.
        ''' </summary>
        Public Sub EndProcess(ByVal abAborted As Boolean)
            If Not m_RTContext.Communicator.IsRunning(Me) Then m_bInProcess = False
        End Sub

    End Class

    ''' <summary>
    ''' One transaction of a group: the command it carries and its status.
    ''' </summary>
    Public Class CRTTransaction

        Friend Sub New(ByVal aCommand As Comm.IRTCommand, ByVal abDownload As Boolean)
            Command = aCommand
            Download = abDownload
        End Sub

        Friend ReadOnly Download As Boolean
        Friend InvokeId As String

        Public Enum RTTransactionStatusCode
            RTStatusOk
            RTStatusCommunicationError
            RTStatusMessageSendingError
            RTStatusMessageResponseTimeOutError
            RTStatusMessageCallbackError
            RTStatusOperationAbortedError
            RTStatusOPIFailed
            RTStatusCallbackFailed
        End Enum

        Public ReadOnly Property Command() As Comm.IRTCommand

        Public Property StatusCode() As RTTransactionStatusCode

    End Class

End Namespace
