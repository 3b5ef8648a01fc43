' Stand-in for the outside assembly MIDETRA.DTM.Model.DataModel: orders, their progress and the call context.
Namespace MIDETRA.DTM.Model.DataModel

    ''' <summary>
    ''' Progress sink of an order; a message with a percentage ends the progress display.
    ''' </summary>
    Public Interface IWorkProgress
        Sub SetMessage(ByVal anPercent As Integer, ByVal astrMessage As String)
    End Interface

    ''' <summary>
    ''' Progress of one communication order: invoke id, phase, state and percentage.
    ''' </summary>
    Public Class CCommunicationProgress
        Implements IWorkProgress

        Public Enum eState
            Created
            Submitted
            WaitProcessed
            Finished
            Canceled
            FinishedWithError
        End Enum

        Public Enum ePhase
            parameters
        End Enum

        Private m_InvokeId As String
        ''' <summary>
        ''' The order reads for a cyclic job (its transaction group is cyclic).
        ''' </summary>
        Friend m_IsCyclic As Boolean
        Friend m_Progress As Integer
        Friend m_State As eState
        Private m_Phase As ePhase

        Friend Sub New(ByVal astrInvokeId As String)
            m_InvokeId = astrInvokeId
        End Sub

        ''' <summary>
        ''' Returns the progress as CCommunicationProgress, or Nothing when it is another kind.
        ''' </summary>
        Public Shared Function [TryCast](ByVal aProgress As IWorkProgress) As CCommunicationProgress
            Return TryCast(aProgress, CCommunicationProgress)
        End Function

        Public ReadOnly Property InvokeId() As String
            Get
                Return m_InvokeId
            End Get
        End Property

        Public ReadOnly Property IsCyclic() As Boolean
            Get
                Return m_IsCyclic
            End Get
        End Property

        Public ReadOnly Property Progress() As Integer
            Get
                Return m_Progress
            End Get
        End Property

        Public ReadOnly Property State() As eState
            Get
                Return m_State
            End Get
        End Property

        Public ReadOnly Property Phase() As ePhase
            Get
                Return m_Phase
            End Get
        End Property

        ''' <summary>
        ''' The last message, e.g. why the order failed.
        ''' </summary>
        Public ReadOnly Property Message() As String

        Public Sub SetMessage(ByVal anPercent As Integer, ByVal astrMessage As String) Implements IWorkProgress.SetMessage
            m_Progress = anPercent
            _Message = astrMessage
        End Sub
    End Class

    ''' <summary>
    ''' The action a model call runs in.
    ''' </summary>
    Public Class CCallContext

        Public Enum eAction
            OpenDeviceEdit
            FdtLoadDtmDataSet
            FdtWriteDtmDataSet
            OnLineFunctionStart
        End Enum

        Private m_Action As eAction

        ''' <summary>
        ''' Keeps the action the mirror is now busy with (e.g. loading the data set).
        ''' </summary>
        Public Sub EnterGlobalAction(ByVal anAction As eAction)
            m_Action = anAction
        End Sub
    End Class

    ''' <summary>
    ''' A read, write or validation order of the data server.
    ''' </summary>
    Public Class COrder
        Inherits Global.ICS.Libraries.ProcessModel.CProcessOrder

        Public Enum eValidateType
            None
            DownloadOfParameters
        End Enum

        Private ReadOnly m_bWrite As Boolean
        Private ReadOnly m_bComplete As Boolean
        Private ReadOnly m_Progress As CCommunicationProgress
        Private m_ErrorCode As Global.MIDETRA.DTM.Model.CommunicationModel.CCommandStatus
        Private m_bSucceeded As Boolean

        ''' <summary>
        ''' A read or write order of the invoke id, on the whole data set (abComplete) or a part;
        ''' without validation.
        ''' </summary>
        Friend Sub New(ByVal abWrite As Boolean, ByVal abComplete As Boolean, ByVal astrInvokeId As String)
            m_bWrite = abWrite
            m_bComplete = abComplete
            m_Progress = New CCommunicationProgress(astrInvokeId)
        End Sub

        Public ReadOnly Property ValidateType() As eValidateType
            Get
                Return eValidateType.None
            End Get
        End Property

        Public ReadOnly Property IsRead() As Boolean
            Get
                Return Not m_bWrite
            End Get
        End Property

        Public ReadOnly Property IsWrite() As Boolean
            Get
                Return m_bWrite
            End Get
        End Property

        Public ReadOnly Property IsComplete() As Boolean
            Get
                Return m_bComplete
            End Get
        End Property

        ''' <summary>
        ''' Orders of private functions are not made here.
        ''' </summary>
        Public ReadOnly Property IsPrivateFunc() As Boolean
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property IsAnyCanceled() As Boolean
            Get
                Return m_Progress.State = CCommunicationProgress.eState.Canceled
            End Get
        End Property

        ''' <summary>
        ''' The action the order was made for; the frame's reads and writes of parameter lists
        ''' and its device status read run as OnLineFunctionStart.
        ''' </summary>
        Friend m_Action As CCallContext.eAction

        Public ReadOnly Property CurrentAction() As CCallContext.eAction
            Get
                Return m_Action
            End Get
        End Property

        Public ReadOnly Property Progress() As IWorkProgress
            Get
                Return m_Progress
            End Get
        End Property

        ''' <summary>
        ''' The status of the first command that failed, else status 0; Nothing before the order ended.
        ''' </summary>
        Public ReadOnly Property ErrorCode() As Global.MIDETRA.DTM.Model.CommunicationModel.CCommandStatus
            Get
                Return m_ErrorCode
            End Get
        End Property

        Public Function IsSucceeded() As Boolean
            Return m_bSucceeded
        End Function

        Public Sub SetSubmitted()
            m_Progress.m_State = CCommunicationProgress.eState.Submitted
        End Sub

        Public Sub SetWaitProcessed()
            m_Progress.m_State = CCommunicationProgress.eState.WaitProcessed
        End Sub

        ''' <summary>
        ''' A canceled order stays Canceled.
        ''' </summary>
        Friend Sub Finish(ByVal abSucceeded As Boolean, ByVal aErrorCode As Global.MIDETRA.DTM.Model.CommunicationModel.CCommandStatus)
            m_bSucceeded = abSucceeded
            m_ErrorCode = aErrorCode
            If IsAnyCanceled Then Return
            m_Progress.m_State = If(abSucceeded, CCommunicationProgress.eState.Finished, CCommunicationProgress.eState.FinishedWithError)
        End Sub

        Friend Sub Cancel()
            m_Progress.m_State = CCommunicationProgress.eState.Canceled
        End Sub
    End Class

    ''' <summary>
    ''' History client of one GUI or invoke id.
    ''' </summary>
    Public Class CHistoryClient
        Inherits Global.ICS.Libraries.ProcessModel.CProcessHistoryClient

        Public Sub New(ByVal astrClient As String)
            MyBase.New(astrClient)
        End Sub
    End Class

End Namespace
