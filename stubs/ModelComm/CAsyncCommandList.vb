' Stand-in for the outside assembly MIDETRA.DTM.Model.CommunicationModel: the command list of one order, executed asynchronously.
Namespace MIDETRA.DTM.Model.CommunicationModel

    Public Class CAsyncCommandList
        Inherits CCommandList

        Private m_Progress As Integer

        ''' <summary>Progress in percent, as last reported by the executing side.</summary>
        Public Property Progress() As Integer
            Get
                Return m_Progress
            End Get
            Set(ByVal Value As Integer)
                m_Progress = Value
            End Set
        End Property

        Public ReadOnly Property Order() As MIDETRA.DTM.Model.DataModel.COrder
            Get
                Throw New NotImplementedException()
            End Get
        End Property

        Public ReadOnly Property TransIdList() As ICS.Libraries.ProcessModel.CProcessTransIdList
            Get
                Throw New NotImplementedException()
            End Get
        End Property

        Public ReadOnly Property IsMixed() As Boolean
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

        Public ReadOnly Property Phase() As MIDETRA.DTM.Model.DataModel.CCommunicationProgress.ePhase
            Get
                Throw New NotImplementedException()
            End Get
        End Property

        Public ReadOnly Property ClientInvokeId() As String
            Get
                Throw New NotImplementedException()
            End Get
        End Property

        Public ReadOnly Property ServerInvokeId() As String
            Get
                Throw New NotImplementedException()
            End Get
        End Property

        ''' <summary>Number of values changed by the execution.</summary>
        Public ReadOnly Property Changed() As Integer
            Get
                Throw New NotImplementedException()
            End Get
        End Property

        Public Function GetCommands(ByVal aClass As CCommand.eClass) As CCommandList
            Throw New NotImplementedException()
        End Function

        ''' <summary>Sets aStatus on the commands that no status category was assigned to.</summary>
        Public Sub SetUnassignedStatus(ByVal aStatus As CCommandStatus)
            Throw New NotImplementedException()
        End Sub

    End Class

End Namespace
