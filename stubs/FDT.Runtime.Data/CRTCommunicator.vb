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

        Public ReadOnly Property CommState() As RTCommunicatorCommState
            Get
                Throw New NotImplementedException()
            End Get
        End Property

        Public ReadOnly Property CommunicationIsBusy() As Boolean
            Get
                Throw New NotImplementedException()
            End Get
        End Property

        Public ReadOnly Property FdtCommunication() As Global.Jigfdt.Fdt100.IFdtCommunication
            Get
                Throw New NotImplementedException()
            End Get
        End Property

        Public Function OpenConnection() As Boolean
            Throw New NotImplementedException()
        End Function

        Public Sub ReleaseConnection()
            Throw New NotImplementedException()
        End Sub

        Public Function GetDataExchangeRequests(ByVal aGroupId As String) As CRTTransaction()
            Throw New NotImplementedException()
        End Function

        ''' <summary>
        ''' Sends the current transaction again after the given delay in milliseconds.
        ''' </summary>
        Public Sub RepeatCurrentTransaction(ByVal anDelay As Integer)
            Throw New NotImplementedException()
        End Sub

    End Class

End Namespace
