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
        ''' <summary>
        ''' True when the condition selects the tag (the mirror's SelectParameters asks it).
        ''' </summary>
        Function IsSelected(ByVal aTag As CProcessTag) As Boolean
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

        ''' <summary>
        ''' The full names ("Block.Name") of the parameters the list holds.
        ''' </summary>
        Friend ReadOnly Names As New System.Collections.Generic.HashSet(Of String)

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

        ''' <summary>
        ''' True when the list holds the parameter's name.
        ''' </summary>
        Public Function IsSelected(ByVal aTag As CProcessTag) As Boolean Implements IProcessObjectSelectCondition.IsSelected
            Return Array.IndexOf(m_Names, CType(aTag, Global.MIDETRA.DTM.Model.DataModel.CParameter).Name) >= 0
        End Function

    End Class

    ''' <summary>
    ''' The transaction id of a block's tag: its full name "Block.Name".
    ''' </summary>
    Friend Class CProcessTagName
        Implements IProcessTransId

        Friend ReadOnly FullName As String

        Friend Sub New(ByVal astrFullName As String)
            FullName = astrFullName
        End Sub

    End Class

    ''' <summary>
    ''' A set of select conditions; it defines the data set of a sub server.
    ''' </summary>
    Public Class CSelectConditionSet
        Implements IProcessObjectSelectCondition

        Public Function IsSelected(ByVal aTag As CProcessTag) As Boolean Implements IProcessObjectSelectCondition.IsSelected
            Throw New NotImplementedException()
        End Function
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
        ''' The client's key; histories are matched by it.
        ''' </summary>
        Friend ReadOnly Property Client() As String
            Get
                Return m_Client
            End Get
        End Property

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

        ''' <summary>
        ''' True once a client changed the value (CParameter.SetValueModified).
        ''' </summary>
        Friend m_bModified As Boolean

        Public ReadOnly Property Value() As CProcessValue
            Get
                Return m_Value
            End Get
        End Property

        Friend m_TransId As IProcessTransId

        Public ReadOnly Property TransId() As IProcessTransId
            Get
                Return m_TransId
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
        Inherits MarshalByRefObject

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
        Implements IProcessHistory

        Private ReadOnly m_Originators As New System.Collections.Generic.List(Of IHistoryOriginator)
        ''' <summary>
        ''' Per client key: each tag the client changed, with its value and modified flag from
        ''' before the client's first change.
        ''' </summary>
        Private ReadOnly m_History As New System.Collections.Generic.Dictionary(Of String, System.Collections.Generic.Dictionary(Of CProcessTag, System.Tuple(Of CProcessValue, Boolean)))

        Public Sub RegisterOriginator(ByVal aOriginator As IHistoryOriginator)
            m_Originators.Add(aOriginator)
        End Sub

        ''' <summary>
        ''' Called before the client changes the tag; only the state before its first change is kept.
        ''' </summary>
        Friend Sub RecordHistory(ByVal astrClient As String, ByVal aTag As CProcessTag)
            Dim lTags As System.Collections.Generic.Dictionary(Of CProcessTag, System.Tuple(Of CProcessValue, Boolean)) = Nothing
            If Not m_History.TryGetValue(astrClient, lTags) Then
                lTags = New System.Collections.Generic.Dictionary(Of CProcessTag, System.Tuple(Of CProcessValue, Boolean))
                m_History(astrClient) = lTags
            End If
            If Not lTags.ContainsKey(aTag) Then lTags(aTag) = System.Tuple.Create(aTag.m_Value, aTag.m_bModified)
        End Sub

        ''' <summary>
        ''' True when the client changed the tag: aValue is the tag's value before its first change.
        ''' </summary>
        Friend Function TryGetRecorded(ByVal aClient As CProcessHistoryClient, ByVal aTag As CProcessTag, ByRef aValue As CProcessValue) As Boolean
            Dim lTags As System.Collections.Generic.Dictionary(Of CProcessTag, System.Tuple(Of CProcessValue, Boolean)) = Nothing
            If aClient Is Nothing OrElse aClient.Client Is Nothing OrElse Not m_History.TryGetValue(aClient.Client, lTags) OrElse Not lTags.ContainsKey(aTag) Then Return False
            aValue = lTags(aTag).Item1
            Return True
        End Function

        ''' <summary>
        ''' The tag's value from before a client's change that is still recorded; Nothing when none is.
        ''' </summary>
        Friend Function GetRecordedValue(ByVal aTag As CProcessTag) As CProcessValue
            For Each lTags As System.Collections.Generic.Dictionary(Of CProcessTag, System.Tuple(Of CProcessValue, Boolean)) In m_History.Values
                If lTags.ContainsKey(aTag) Then Return lTags(aTag).Item1
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' Clears the history of the originator for the objects the condition selects (Nothing:
        ''' all objects).
        ''' </summary>
        Public Sub ClearHistory(ByVal aOriginator As IHistoryLinkOriginator, ByVal aCondition As IProcessObjectSelectCondition)
            If aCondition IsNot Nothing Then Throw New NotImplementedException()
            m_History.Remove(CType(aOriginator, CProcessHistoryClient).Client)
        End Sub

        ''' <summary>
        ''' Puts back every tag the originator changed as it was before, then drops its history.
        ''' </summary>
        Protected Sub RestoreHistory(ByVal aOriginator As IHistoryLinkOriginator)
            Dim lstrClient As String = CType(aOriginator, CProcessHistoryClient).Client
            Dim lTags As System.Collections.Generic.Dictionary(Of CProcessTag, System.Tuple(Of CProcessValue, Boolean)) = Nothing
            If Not m_History.TryGetValue(lstrClient, lTags) Then Return
            For Each lEntry As System.Collections.Generic.KeyValuePair(Of CProcessTag, System.Tuple(Of CProcessValue, Boolean)) In lTags
                lEntry.Key.m_Value = lEntry.Value.Item1
                lEntry.Key.m_bModified = lEntry.Value.Item2
            Next
            m_History.Remove(lstrClient)
        End Sub

    End Class

    ''' <summary>
    ''' The transaction server of the process model; the main server and its sub servers. A GUI
    ''' in another application domain reaches it by reference.
    ''' </summary>
    Public MustInherit Class CProcessTransServer
        Inherits MarshalByRefObject
        Implements IProcessTransProvider

        ''' <summary>
        ''' The data set id of the main server.
        ''' </summary>
        Public Shared ReadOnly MainServerId As System.Guid = System.Guid.Empty

        ''' <summary>
        ''' The sub servers started from this server.
        ''' </summary>
        Friend ReadOnly m_SubServers As New System.Collections.Generic.List(Of CProcessTransServer)

        Public Function GetSubServers() As CProcessTransServer()
            Return m_SubServers.ToArray()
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

        Friend ReadOnly Property Id() As String
            Get
                Return m_Id
            End Get
        End Property

        ''' <summary>
        ''' Processes the trigger with no trigger blocking it.
        ''' </summary>
        Friend Function DoProcess() As eResult
            Return Process(New String() {})
        End Function

        ''' <summary>
        ''' Processes the event; aBlockList names the triggers that block it.
        ''' </summary>
        Protected MustOverride Function Process(ByVal aBlockList As String()) As eResult

        Public MustOverride Function Clone(ByVal aProvider As Global.ICS.Libraries.Core.ICloneProvider) As IProcessObject

    End Class

End Namespace
