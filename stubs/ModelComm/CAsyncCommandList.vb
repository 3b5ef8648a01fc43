' Stand-in for the outside assembly MIDETRA.DTM.Model.CommunicationModel: the command list of one order, executed asynchronously.
Namespace MIDETRA.DTM.Model.CommunicationModel

    Public Class CAsyncCommandList
        Inherits CCommandList

        Private m_Progress As Integer
        Private ReadOnly m_Order As MIDETRA.DTM.Model.DataModel.COrder
        Private ReadOnly m_TransIdList As ICS.Libraries.ProcessModel.CProcessTransIdList
        Friend m_nChanged As Integer

        Friend Sub New(ByVal aOrder As MIDETRA.DTM.Model.DataModel.COrder, ByVal aTransIdList As ICS.Libraries.ProcessModel.CProcessTransIdList)
            m_Order = aOrder
            m_TransIdList = aTransIdList
        End Sub

        ''' <summary>Progress in percent, as last reported by the executing side; it is the order's progress.</summary>
        Public Property Progress() As Integer
            Get
                Return m_Progress
            End Get
            Set(ByVal Value As Integer)
                m_Progress = Value
                CType(m_Order.Progress, MIDETRA.DTM.Model.DataModel.CCommunicationProgress).m_Progress = Value
            End Set
        End Property

        Public ReadOnly Property Order() As MIDETRA.DTM.Model.DataModel.COrder
            Get
                Return m_Order
            End Get
        End Property

        Public ReadOnly Property TransIdList() As ICS.Libraries.ProcessModel.CProcessTransIdList
            Get
                Return m_TransIdList
            End Get
        End Property

        ''' <summary>
        ''' The list holds the commands of the order's direction only.
        ''' </summary>
        Public ReadOnly Property IsMixed() As Boolean
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property IsComplete() As Boolean
            Get
                Return m_Order.IsComplete
            End Get
        End Property

        Public ReadOnly Property IsPrivateFunc() As Boolean
            Get
                Return m_Order.IsPrivateFunc
            End Get
        End Property

        Public ReadOnly Property Phase() As MIDETRA.DTM.Model.DataModel.CCommunicationProgress.ePhase
            Get
                Return CType(m_Order.Progress, MIDETRA.DTM.Model.DataModel.CCommunicationProgress).Phase
            End Get
        End Property

        Public ReadOnly Property ClientInvokeId() As String
            Get
                Return CType(m_Order.Progress, MIDETRA.DTM.Model.DataModel.CCommunicationProgress).InvokeId
            End Get
        End Property

        Public ReadOnly Property ServerInvokeId() As String
            Get
                Return ClientInvokeId
            End Get
        End Property

        ''' <summary>Number of values changed by the execution.</summary>
        Public ReadOnly Property Changed() As Integer
            Get
                Return m_nChanged
            End Get
        End Property

        Public Function GetCommands(ByVal aClass As CCommand.eClass) As CCommandList
            Throw New NotImplementedException()
        End Function

        ''' <summary>Sets aStatus on the commands that no status category was assigned to.</summary>
        Public Sub SetUnassignedStatus(ByVal aStatus As CCommandStatus)
            For lIndex As Integer = 0 To Count - 1
                If [Me](lIndex).Status Is Nothing Then [Me](lIndex).Status = aStatus
            Next
        End Sub

    End Class

End Namespace
