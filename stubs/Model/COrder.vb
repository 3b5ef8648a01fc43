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
            Canceled
            FinishedWithError
        End Enum

        Public Enum ePhase
            parameters
        End Enum

        Private m_InvokeId As String
        Private m_IsCyclic As Boolean
        Private m_Progress As Integer
        Private m_State As eState
        Private m_Phase As ePhase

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

        Public Sub SetMessage(ByVal anPercent As Integer, ByVal astrMessage As String) Implements IWorkProgress.SetMessage
            Throw New NotImplementedException()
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

        Public ReadOnly Property ValidateType() As eValidateType
            Get
                Throw New NotImplementedException()
            End Get
        End Property

        Public ReadOnly Property IsRead() As Boolean
            Get
                Throw New NotImplementedException()
            End Get
        End Property

        Public ReadOnly Property IsWrite() As Boolean
            Get
                Throw New NotImplementedException()
            End Get
        End Property

        Public ReadOnly Property IsComplete() As Boolean
            Get
                Throw New NotImplementedException()
            End Get
        End Property

        Public ReadOnly Property IsPrivateFunc() As Boolean
            Get
                Throw New NotImplementedException()
            End Get
        End Property

        Public ReadOnly Property IsAnyCanceled() As Boolean
            Get
                Throw New NotImplementedException()
            End Get
        End Property

        Public ReadOnly Property CurrentAction() As CCallContext.eAction
            Get
                Throw New NotImplementedException()
            End Get
        End Property

        Public ReadOnly Property Progress() As IWorkProgress
            Get
                Throw New NotImplementedException()
            End Get
        End Property

        Public ReadOnly Property ErrorCode() As Global.MIDETRA.DTM.Model.CommunicationModel.CCommandStatus
            Get
                Throw New NotImplementedException()
            End Get
        End Property

        Public Function IsSucceeded() As Boolean
            Throw New NotImplementedException()
        End Function

        Public Sub SetSubmitted()
            Throw New NotImplementedException()
        End Sub

        Public Sub SetWaitProcessed()
            Throw New NotImplementedException()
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
