' Stand-in for the outside assembly MIDETRA.DTM.FDT.Runtime: the communicator that runs a DTM's transactions over the parent's communication channel.
Namespace MIDETRA.DTM.FDT.Runtime

    Public Class CRTCommunicator

        Public Enum RTCommunicatorCommState
            CommOff
            CommOn
            CommTxWaiting
            CommRxWaiting
            CommDenied
            CommError
        End Enum

        Public Enum RTCommunicationErrorBehavior
            ProceedOnError = 1
        End Enum

        ''' <summary>
        ''' The protocol object used for the transactions; Nothing while no communication is set.
        ''' </summary>
        Public Property CommProtocolObject() As Comm.CRTCommProtocol

        Public Property CommunicationSink() As CRTFdtCommunicationInterface

        Public Property ErrorBehavior() As RTCommunicationErrorBehavior

        Public Property CommunicationErrorRetries() As Integer

        ''' <summary>
        ''' Watchdog time in milliseconds.
        ''' </summary>
        Public Property WatchDogTimeout() As Integer

        Private m_FdtCommunication As Global.Jigfdt.Fdt100.IFdtCommunication
        Private m_State As RTCommunicatorCommState = RTCommunicatorCommState.CommOff
        Private m_Running As CRTTransactionGroup
        Private m_nInvoke As Integer
        Private m_nRepeatDelay As Integer = -1
        Private ReadOnly m_Requests As New System.Collections.Generic.Dictionary(Of String, CRTTransaction())

        ''' <summary>
        ''' CommOff without a channel, CommOn with one, CommTxWaiting while a request waits for
        ''' its answer, CommError after the channel aborted.
        ''' </summary>
        Public ReadOnly Property CommState() As RTCommunicatorCommState
            Get
                Return m_State
            End Get
        End Property

        ''' <summary>
        ''' True while a transaction group runs.
        ''' </summary>
        Public ReadOnly Property CommunicationIsBusy() As Boolean
            Get
                Return m_Running IsNot Nothing
            End Get
        End Property

        Public ReadOnly Property FdtCommunication() As Global.Jigfdt.Fdt100.IFdtCommunication
            Get
                Return m_FdtCommunication
            End Get
        End Property

        Friend Sub SetFdtCommunication(ByVal aCommunication As Global.Jigfdt.Fdt100.IFdtCommunication)
            m_FdtCommunication = aCommunication
            m_State = If(aCommunication Is Nothing, RTCommunicatorCommState.CommOff, RTCommunicatorCommState.CommOn)
        End Sub

        ''' <summary>
        ''' True while the parent's channel is set: the connection is the channel itself.
        ''' </summary>
        Public Function OpenConnection() As Boolean
            Return m_FdtCommunication IsNot Nothing
        End Function

        ''' <summary>
        ''' The channel stays with the DTM until the frame releases the communication, so there
        ''' is nothing to release here.
        ''' </summary>
        Public Sub ReleaseConnection()
        End Sub

        Friend Function IsRunning(ByVal aGroup As CRTTransactionGroup) As Boolean
            Return m_Running Is aGroup
        End Function

        ''' <summary>
        ''' The transactions of the group's last run (none before).
        ''' </summary>
        Public Function GetDataExchangeRequests(ByVal aGroupId As String) As CRTTransaction()
            Dim lRequests As CRTTransaction() = Nothing
            If m_Requests.TryGetValue(aGroupId, lRequests) Then Return lRequests
            Return New CRTTransaction() {}
        End Function

        ''' <summary>
        ''' Sends the current transaction again after the given delay in milliseconds.
        ''' </summary>
        Public Sub RepeatCurrentTransaction(ByVal anDelay As Integer)
            m_nRepeatDelay = anDelay
        End Sub

        ''' <summary>
        ''' Starts the group's transactions; False without a protocol object or while another
        ''' group runs.
        ''' </summary>
        Friend Function Start(ByVal aGroup As CRTTransactionGroup, ByVal aTransactions As CRTTransaction()) As Boolean
            If CommProtocolObject Is Nothing OrElse m_FdtCommunication Is Nothing OrElse m_Running IsNot Nothing Then Return False
            m_Requests(aGroup.GroupId) = aTransactions
            m_Running = aGroup
            Return True
        End Function

        ''' <summary>
        ''' Builds the transaction's request frame and hands it to the channel; False when the
        ''' command builds none or the channel refuses it.
        ''' </summary>
        Friend Function Send(ByVal aTransaction As CRTTransaction, ByVal aRTContext As CRTContext) As Boolean
            Dim lRequest As New Comm.CRTCommPacket()
            If Not aTransaction.Command.BuildTransactionRequest(aRTContext, lRequest, aTransaction.Download) Then Return False
            m_nInvoke += 1
            aTransaction.InvokeId = m_nInvoke.ToString()
            m_State = RTCommunicatorCommState.CommTxWaiting
            Return m_FdtCommunication.TransactionRequest(CommunicationSink, aTransaction.InvokeId, lRequest.Data)
        End Function

        ''' <summary>
        ''' Takes a repeat that the evaluated answer asked for: its delay, -1 when none.
        ''' </summary>
        Friend Function TakeRepeat() As Integer
            TakeRepeat = m_nRepeatDelay
            m_nRepeatDelay = -1
        End Function

        Friend Sub Finished()
            m_Running = Nothing
            If m_State = RTCommunicatorCommState.CommTxWaiting Then m_State = RTCommunicatorCommState.CommOn
        End Sub

        ''' <summary>
        ''' The channel's answer goes to the running group; answers of other requests are dropped.
        ''' </summary>
        Friend Sub OnTransactionResponse(ByVal aInvokeId As String, ByVal aData As Byte())
            If m_Running Is Nothing Then Return
            m_Running.OnResponse(aInvokeId, aData)
        End Sub

        ''' <summary>
        ''' The running group ends aborted; the connection counts as failed.
        ''' </summary>
        Friend Sub OnAbort()
            If m_Running IsNot Nothing Then m_Running.OnAbort()
            m_State = RTCommunicatorCommState.CommError
        End Sub

    End Class

End Namespace
