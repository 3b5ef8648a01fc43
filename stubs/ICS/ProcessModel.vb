' Stand-in for the outside assembly ICS.Libraries.ProcessModel: the process model (server, mirror, blocks, tags, groups, orders, history, triggers, select conditions).
Namespace ICS.Libraries.ProcessModel

    ''' <summary>
    ''' An object of the process model.
    ''' </summary>
    Public Interface IProcessObject
    End Interface

    ''' <summary>
    ''' A condition that selects process objects.
    ''' </summary>
    Public Interface IProcessObjectSelectCondition
    End Interface

    ''' <summary>
    ''' The value history of the process tags.
    ''' </summary>
    Public Interface IProcessHistory
    End Interface

    ''' <summary>
    ''' The transaction id of a process tag.
    ''' </summary>
    Public Interface IProcessTransId
    End Interface

    ''' <summary>
    ''' The provider of the transactions of a mirror (its server).
    ''' </summary>
    Public Interface IProcessTransProvider
    End Interface

    ''' <summary>
    ''' The originator of history entries.
    ''' </summary>
    Public Interface IHistoryOriginator
    End Interface

    ''' <summary>
    ''' An originator of history entries that may be linked to another one.
    ''' </summary>
    Public Interface IHistoryLinkOriginator
    End Interface

    ''' <summary>
    ''' A list of transaction ids.
    ''' </summary>
    Public Class CProcessTransIdList
    End Class

    ''' <summary>
    ''' A list of process tags.
    ''' </summary>
    Public Class CProcessTagList

        Private ReadOnly m_Tags As New System.Collections.Generic.List(Of CProcessTag)

        Public ReadOnly Property Count() As Integer
            Get
                Return m_Tags.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal anIndex As Integer) As CProcessTag
            Get
                Return m_Tags(anIndex)
            End Get
        End Property

        Friend Sub Add(ByVal aTag As CProcessTag)
            m_Tags.Add(aTag)
        End Sub

    End Class

    ''' <summary>
    ''' Selects the process objects named in a list.
    ''' </summary>
    Public Class CProcessSelectFromNames
        Implements IProcessObjectSelectCondition

        Private ReadOnly m_Names As String()

        Public Sub New(ByVal astrNames As String())
            m_Names = astrNames
        End Sub

    End Class

    ''' <summary>
    ''' A set of select conditions; it defines the data set of a sub server.
    ''' </summary>
    Public Class CSelectConditionSet
        Implements IProcessObjectSelectCondition
    End Class

    ''' <summary>
    ''' A client of the value history, known by its key.
    ''' </summary>
    Public Class CProcessHistoryClient
        Implements IHistoryOriginator, IHistoryLinkOriginator

        ''' <summary>
        ''' The client that stands for every client.
        ''' </summary>
        Public Shared ReadOnly AnyClient As New CProcessHistoryClient(Nothing)

        Private ReadOnly m_Client As String
        Private m_Link As IHistoryLinkOriginator

        Public Sub New(ByVal astrClient As String)
            m_Client = astrClient
        End Sub

        ''' <summary>
        ''' The originator this client's history is linked to.
        ''' </summary>
        Public Property Link() As IHistoryLinkOriginator
            Get
                Return m_Link
            End Get
            Set(ByVal value As IHistoryLinkOriginator)
                m_Link = value
            End Set
        End Property

    End Class

    ''' <summary>
    ''' An order (read, write, validation) of the process model.
    ''' </summary>
    Public MustInherit Class CProcessOrder
    End Class

    ''' <summary>
    ''' The model base: the device description the mirror is built from.
    ''' </summary>
    Public MustInherit Class CProcessModelBase
    End Class

    ''' <summary>
    ''' A process tag (one value of a block).
    ''' </summary>
    Public MustInherit Class CProcessTag

        ''' <summary>
        ''' The value the tag holds (Nothing until one is set).
        ''' </summary>
        Friend m_Value As CProcessValue

        Public ReadOnly Property Value() As CProcessValue
            Get
                Return m_Value
            End Get
        End Property

        Public ReadOnly Property TransId() As IProcessTransId
            Get
                Throw New NotImplementedException()
            End Get
        End Property

    End Class

    ''' <summary>
    ''' A block of process tags.
    ''' </summary>
    Public MustInherit Class CProcessBlock

        Friend m_Name As String

        Public ReadOnly Property Name() As String
            Get
                Return m_Name
            End Get
        End Property

    End Class

    ''' <summary>
    ''' A node of the group tree.
    ''' </summary>
    Public MustInherit Class CProcessGroup

        Friend m_Id As String
        Friend m_Parent As CProcessGroup
        Friend ReadOnly m_Children As New System.Collections.Generic.List(Of CProcessGroup)

        Public ReadOnly Property Id() As String
            Get
                Return m_Id
            End Get
        End Property

        ''' <summary>
        ''' The root is the group without a parent.
        ''' </summary>
        Public ReadOnly Property IsRoot() As Boolean
            Get
                Return m_Parent Is Nothing
            End Get
        End Property

        Public ReadOnly Property Parent() As CProcessGroup
            Get
                Return m_Parent
            End Get
        End Property

        Public ReadOnly Property ChildCount() As Integer
            Get
                Return m_Children.Count
            End Get
        End Property

        Public Function GetChild(ByVal anIndex As Integer) As CProcessGroup
            Return m_Children(anIndex)
        End Function

    End Class

    ''' <summary>
    ''' The mirror of the process values held by a server.
    ''' </summary>
    Public MustInherit Class CProcessMirror

        Public Sub RegisterOriginator(ByVal aOriginator As IHistoryOriginator)
            Throw New NotImplementedException()
        End Sub

        ''' <summary>
        ''' Clears the history of the originator for the objects the condition selects (Nothing:
        ''' all objects).
        ''' </summary>
        Public Sub ClearHistory(ByVal aOriginator As IHistoryLinkOriginator, ByVal aCondition As IProcessObjectSelectCondition)
            Throw New NotImplementedException()
        End Sub

    End Class

    ''' <summary>
    ''' The transaction server of the process model; the main server and its sub servers.
    ''' </summary>
    Public MustInherit Class CProcessTransServer
        Implements IProcessTransProvider

        ''' <summary>
        ''' The data set id of the main server.
        ''' </summary>
        Public Shared ReadOnly MainServerId As System.Guid = System.Guid.Empty

        Public Function GetSubServers() As CProcessTransServer()
            Throw New NotImplementedException()
        End Function

    End Class

    ''' <summary>
    ''' A trigger that is processed when the objects it watches change.
    ''' </summary>
    Public MustInherit Class CProcessTrigger
        Implements IProcessObject

        Public Enum eResult
            eSUCCESS
            eERROR
            ePASSIVATE
        End Enum

        Private ReadOnly m_Id As String

        Protected Sub New(ByVal astrId As String)
            m_Id = astrId
        End Sub

        ''' <summary>
        ''' Copy constructor.
        ''' </summary>
        Protected Sub New(ByVal aTrigger As CProcessTrigger)
            m_Id = aTrigger.m_Id
        End Sub

        ''' <summary>
        ''' Processes the event; aBlockList names the triggers that block it.
        ''' </summary>
        Protected MustOverride Function Process(ByVal aBlockList As String()) As eResult

        Public MustOverride Function Clone(ByVal aProvider As Global.ICS.Libraries.Core.ICloneProvider) As IProcessObject

    End Class

End Namespace
