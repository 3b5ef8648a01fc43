' Stand-in for the outside assembly MIDETRA.DTM.FDT.Runtime: transaction groups, the whole-data-set up/download group and single transactions.
Namespace MIDETRA.DTM.FDT.Runtime

    Public Class CRTTransactionGroup

        Public Enum RTTransactionGroupStatus
            RTGroupOk
            ComSucceed
            ComRetriesExceeded
            ComRejected
        End Enum

        Private ReadOnly m_RTContext As CRTContext
        Private m_GroupId As String = String.Empty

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

        Public ReadOnly Property LastResultStatus() As RTTransactionGroupStatus
            Get
                Throw New NotImplementedException()
            End Get
        End Property

        Public Function OpenConnection() As RTTransactionGroupStatus
            Throw New NotImplementedException()
        End Function

        Public Function AddRequests(ByVal aCommandList As Comm.IRTCommandList) As RTTransactionGroupStatus
            Throw New NotImplementedException()
        End Function

        ''' <summary>
        ''' Runs the added requests. The listener gets progress and the finish with aExtraData.
        ''' </summary>
        Public Function ExecuteRequests(ByVal aListener As IRTProgress, ByVal aExtraData As Object, _
                                        ByVal abOpenConnection As Boolean, ByVal abCloseConnection As Boolean, _
                                        ByVal abUpdateGui As Boolean, ByVal abReadBack As Boolean, _
                                        ByVal aAuditTrailText As String) As RTTransactionGroupStatus
            Throw New NotImplementedException()
        End Function

        Public Sub CancelRequests()
            Throw New NotImplementedException()
        End Sub

        Public Sub RemoveRequests()
            Throw New NotImplementedException()
        End Sub

        Public Sub Clear()
            Throw New NotImplementedException()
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

        Public Sub New(ByVal aRTContext As CRTContext)
            MyBase.New(aRTContext)
        End Sub

        Public ReadOnly Property OnlineTransactionState() As RTOnlineTransactionState
            Get
                Throw New NotImplementedException()
            End Get
        End Property

        Public Function UploadRequest(ByVal aInvokeId As String, ByVal aCommandList As Comm.IRTCommandList, _
                                      ByVal abWithValidate As Boolean, ByVal abShowProgress As Boolean, _
                                      ByVal aListener As IRTProgress, ByVal aExtraData As Object) As Boolean
            Throw New NotImplementedException()
        End Function

        Public Function DownloadRequest(ByVal aInvokeId As String, ByVal aCommandList As Comm.IRTCommandList, _
                                        ByVal abWithValidate As Boolean, ByVal abShowProgress As Boolean, _
                                        ByVal aListener As IRTProgress, ByVal aExtraData As Object) As Boolean
            Throw New NotImplementedException()
        End Function

        Public Function CancelUpDownload(ByVal aInvokeId As String) As Boolean
            Throw New NotImplementedException()
        End Function

        ''' <summary>
        ''' Ends the up/download process; called by name through the DTM interface's queue.
        ''' </summary>
        Public Sub EndProcess(ByVal abAborted As Boolean)
            Throw New NotImplementedException()
        End Sub

    End Class

    ''' <summary>
    ''' One transaction of a group: the command it carries and its status.
    ''' </summary>
    Public Class CRTTransaction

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
            Get
                Throw New NotImplementedException()
            End Get
        End Property

        Public ReadOnly Property StatusCode() As RTTransactionStatusCode
            Get
                Throw New NotImplementedException()
            End Get
        End Property

    End Class

End Namespace
