' Presents a DTM function's group tree to the documentation runtime as a parameter list whose
' elements are group entries (directories), separators and parameters. One CDtmDocParameterList
' object serves as both the list and its cursor. First puts it on the root group, FirstChildOf
' descends one level, and NextOf moves along a level; each returns the same object moved on, a new
' sub list for a child group, or Nothing when the level ends. The cursor state is the current
' group, the current item and the open separator, and FullName, Label, Value and the read and
' write methods all answer for the item the cursor is on. Which groups and items are visited
' depends on the mirror's user level and on the PrintChilds flag of the print request. A second
' class only passes its runtime context to its base communication interface.
#Region "Imports"

Imports System
Imports System.Runtime.InteropServices
Imports System.Xml

Imports ICS.Libraries.ProcessModel

Imports MIDETRA.DTM.GUI.Interface.Remoting
Imports MIDETRA.DTM.FDT.Runtime
Imports MIDETRA.DTM.Model.DataModel

#End Region

#Region "Namespace"

#End Region

#Region "Class CDtmDocParameterList"

''' <summary>
''' The cursor is on one of three kinds of entry. With m_CurrentNode set and no m_CurrNodeItem it is
''' a group entry, with a separator item it is a separator entry, and with a parameter item it is a
''' parameter entry. IsDirectory reports True for the first two.
''' </summary>
<ComVisible(False)>
Public Class CDtmDocParameterList
    Implements IRTParameterList, IRTParameter

#Region "Member Declarations ---------------------------------------------"

    ''' <summary>
    ''' Print request for the documented function. Its FunctionId picks the root group, and its
    ''' PrintChilds flag gates every descent into child groups.
    ''' </summary>
    Private m_DtmFunctionCall As CDtmPrintFunctionCall

    ''' <summary>
    ''' Top of the walk. Paths and UI label paths are made relative to it, and NextOf ends the walk
    ''' here instead of moving to the root's siblings.
    ''' </summary>
    Private m_RootNode As CDtmGroup
    ''' <summary>
    ''' Group the cursor is on. It stays Nothing on a new list until First finds a printable root.
    ''' </summary>
    Private m_CurrentNode As CDtmGroup
    ''' <summary>
    ''' Child group last handed to a sub list; Initialize clears it.
    ''' </summary>
    Private m_CurrentChildNode As CDtmGroup
    ''' <summary>
    ''' Item inside m_CurrentNode that the cursor is on. Nothing means the cursor stands on the
    ''' group entry itself.
    ''' </summary>
    Private m_CurrNodeItem As CDtmGroupItem
    ''' <summary>
    ''' Separator whose run of parameters is open. A parameter's full name includes this separator's
    ''' name, and NextOf clears the field to end the run.
    ''' </summary>
    Private m_CurrSeparator As CDtmGroupItem

    ''' <summary>
    ''' Source of groups, the user level, configuration values and dictionary texts.
    ''' </summary>
    Private m_Mirror As CDtmMirror
    Private m_XmlHelpers As CRTXmlHelpers

    ''' <summary>
    ''' Dictionary text read once in the constructor and copied into each sub list.
    ''' </summary>
    Private m_DictTextNoPrivFktnParamsPrintOut As String

#End Region  'Member Declarations

#Region "CDtmDocParameterList.New - Constructor"

    ''' <summary>
    ''' Looks the root group up by the text of the function id and falls back to the mirror's root
    ''' group when no group carries that id. m_CurrentNode is not set here, so First must run before
    ''' the list is walked.
    ''' </summary>
    Public Sub New(aFuncCall As Business.CDtmPrintFunctionCall, aMirror As CDtmMirror, _
                   aXmlHelpers As CRTXmlHelpers)

        m_DtmFunctionCall = aFuncCall

        m_Mirror = aMirror

        m_XmlHelpers = aXmlHelpers

        Dim lRootNode As CDtmGroup = m_Mirror.GetGroup(aFuncCall.FunctionId.ToString())

        If lRootNode Is Nothing Then
            lRootNode = CType(Me.m_Mirror.GetRootGroup, Business.CDtmGroup)
        End If

        m_RootNode = lRootNode

        ' Starts with no item and no open separator.
        Initialize()

        m_DictTextNoPrivFktnParamsPrintOut = m_Mirror.GetDictonaryText("Fdt.DTMDocumentation.NoPrivFktnParamsPrintOut")

    End Sub  'New

#End Region  'Constructor

#Region "CDtmDocParameterList.New (Sub list) - Constructor"

    ''' <summary>
    ''' Builds the cursor for a child group. Function call, mirror, XML helpers and root come from
    ''' the parent, and the group is aNode. Item and separator are copied from the parent; on the
    ''' NextOf path both are Nothing at that point, so the child starts on its group entry.
    ''' </summary>
    Public Sub New(aDtmDocParameterList As CDtmDocParameterList, aNode As CDtmGroup)

        m_DtmFunctionCall = aDtmDocParameterList.m_DtmFunctionCall

        m_Mirror = aDtmDocParameterList.m_Mirror

        m_XmlHelpers = aDtmDocParameterList.m_XmlHelpers

        m_RootNode = aDtmDocParameterList.m_RootNode

        m_CurrentNode = aNode
        m_CurrNodeItem = aDtmDocParameterList.m_CurrNodeItem
        m_CurrSeparator = aDtmDocParameterList.m_CurrSeparator

        m_DictTextNoPrivFktnParamsPrintOut = aDtmDocParameterList.m_DictTextNoPrivFktnParamsPrintOut

    End Sub  'New (Sub list)

#End Region  'Constructor - CDtmDocParameterList (Sub list)

#Region "CDtmDocParameterList.IsParameter (Private)"

    Private Function IsParameter(aGroupItem As CDtmGroupItem) As Boolean

        If aGroupItem Is Nothing Then
            Return False
        End If

        Return aGroupItem.IsParameter

    End Function  'IsParameter (Private)

#End Region  'CDtmDocParameterList.IsParameter (Private)

#Region "CDtmDocParameterList.IsDirectoryOrSeparator (Private)"

    ''' <summary>
    ''' Returns True whenever a group is set and the item is not a parameter. A missing item (group
    ''' entry) and a separator item both count; a parameter item or a missing group gives False.
    ''' </summary>
    Private Function IsDirectoryOrSeparator(aNode As CDtmGroup, aGroupItem As CDtmGroupItem) As Boolean

        If aNode Is Nothing Then
            Return False
        End If

        'will not handle parameters here
        If IsParameter(aGroupItem) Then
            Return False
        End If

        If IsSeparator(aGroupItem) Then
            'is OK too
        End If

        Return True

    End Function  'IsDirectoryOrSeparator (Private)

#End Region  'CDtmDocParameterList.IsDirectoryOrSeparator (Private)

#Region "CDtmDocParameterList.IsSeparator (Private)"

    Private Function IsSeparator(aGroupItem As CDtmGroupItem) As Boolean

        If aGroupItem Is Nothing Then
            Return False
        End If

        Return aGroupItem.IsSeparator

    End Function  'IsSeparator (Private)

#End Region  'CDtmDocParameterList.IsSeparator (Private)

#Region "CDtmDocParameterList.GetNodeItemFullName (Private)"

    ''' <summary>
    ''' Builds a path by joining, with CombinePaths, the group's IdPath relative to the root, then
    ''' the open separator's name, then the item's own name. The separator's name is added only when
    ''' aSeparator is a separator other than aGroupItem itself. For group path G, separator S and
    ''' parameter P the parts G, S and P are joined and given a leading separator. For S itself, S
    ''' appears once and a trailing separator is added. A missing group or item gives an empty
    ''' string.
    ''' </summary>
    Private Function GetNodeItemFullName(aGroup As CDtmGroup, aSeparator As CDtmGroupItem, aGroupItem As CDtmGroupItem) As String

        Dim lSeparatorName As String
        Dim lNodeItemName As String

        If aGroup Is Nothing Then
            Return String.Empty
        End If

        If aGroupItem Is Nothing Then
            Return String.Empty
        End If

        lNodeItemName = GetNodeItemName(aGroupItem)
        GetNodeItemFullName = aGroup.IdPath(m_RootNode)

        If (Not (aGroupItem Is aSeparator)) And IsSeparator(aSeparator) Then
            lSeparatorName = GetNodeItemName(aSeparator)
            GetNodeItemFullName = CRTParameterPath.CombinePaths(GetNodeItemFullName, lSeparatorName)
        End If

        GetNodeItemFullName = CRTParameterPath.CombinePaths(GetNodeItemFullName, lNodeItemName)

        'supply leading and trailing separator if necessary
        CRTParameterPath.SupplyLeadingSeparator(GetNodeItemFullName)

        If IsSeparator(aGroupItem) Then
            CRTParameterPath.SupplyTrailingSeparator(GetNodeItemFullName)
        End If

    End Function  'GetNodeItemFullName (Private)

#End Region  'CDtmDocParameterList.GetNodeItemFullName (Private)

#Region "CDtmDocParameterList.GetNodeItemByIndex (Private)"

    ''' <summary>
    ''' Checked access. A missing list, an index outside 0 to Count-1, or an element that is not a
    ''' CDtmGroupItem all yield Nothing, which the walk treats as the end of the items.
    ''' </summary>
    Private Function GetNodeItemByIndex(ByVal aNodeItems As ArrayList, ByVal aIndex As Integer) As CDtmGroupItem

        If aNodeItems Is Nothing Then
            Return Nothing
        End If

        If aIndex < 0 Then
            Return Nothing
        End If

        If aIndex >= aNodeItems.Count Then
            Return Nothing
        End If

        If Not TypeOf aNodeItems(aIndex) Is CDtmGroupItem Then
            Return Nothing
        End If

        Return CType(aNodeItems(aIndex), CDtmGroupItem)

    End Function  'GetNodeItemByIndex (Private)

#End Region 'CDtmDocParameterList.GetNodeItemByIndex (Private)

#Region "CDtmDocParameterList.GetNextNodeItem (Private)"

    ''' <summary>
    ''' Returns the first item when aFirst is set, else the item after aCurrentGroupItem. Unless
    ''' GUI.ShowInvisibleParameter is set, items that are not IsPrintable at the mirror's user level
    ''' are skipped. Returns Nothing when no item is left.
    ''' </summary>
    Private Function GetNextNodeItem(aCurrentNode As CDtmGroup, aCurrentGroupItem As CDtmGroupItem, aFirst As Boolean) As CDtmGroupItem

        Dim lNodeItems   As ArrayList
        Dim lNodeItemIdx As Integer
        Dim lShowInvisibleParameter As Boolean
        Dim lCurrentLevel  As Integer

        If aCurrentNode Is Nothing Then
            Return Nothing
        End If

        lNodeItems = aCurrentNode.GetNodeItems

        lNodeItemIdx = 0

        'get index of next item:
        If Not aFirst Then
            ' IndexOf gives -1 when aCurrentGroupItem is not in the list, so the search then
            ' starts at index 0. For example, with items P1, S1, P2 and S1 current, the index
            ' becomes 2 and P2 is tried first.
            lNodeItemIdx = lNodeItems.IndexOf(aCurrentGroupItem) + 1
        End If

        GetNextNodeItem = GetNodeItemByIndex(lNodeItems, lNodeItemIdx)
        lShowInvisibleParameter = CType(m_Mirror.Environment.GetConfigValue("GUI.ShowInvisibleParameter", False), Boolean)
        lCurrentLevel = m_Mirror.UserLevel

        If Not lShowInvisibleParameter Then

            ' Steps past items that are not printable at the user level. The loop stops at the
            ' first printable item or at Nothing past the end.
            While (GetNextNodeItem IsNot Nothing) AndAlso _
                  (Not GetNextNodeItem.IsPrintable(lCurrentLevel))

                lNodeItemIdx += 1
                GetNextNodeItem = GetNodeItemByIndex(lNodeItems, lNodeItemIdx)

            End While

        End If

    End Function  'GetNextNodeItem (Private)

#End Region  'CDtmDocParameterList.GetNextNodeItem (Private)

#Region "CDtmDocParameterList.GetNextNode (Private)"

    ''' <summary>
    ''' Depth-first step. It returns the first printable child, found only when PrintChilds is set,
    ''' and otherwise the direct next sibling. Unlike GetNextSiblingNode, that sibling is not
    ''' filtered by printability.
    ''' </summary>
    Private Function GetNextNode(aCurrentNode As CDtmGroup) As CDtmGroup

        'check if there is child node of aCurrentNode
        GetNextNode = GetFirstChildNode(aCurrentNode)

        If GetNextNode IsNot Nothing Then
            Return GetNextNode
        End If

        'check if aCurrentNode has sibling
        GetNextNode = aCurrentNode.NextSibling

        If GetNextNode IsNot Nothing Then
            Return GetNextNode
        End If

        Return Nothing

    End Function  'GetNextNode (Private)

#End Region  'CDtmDocParameterList.GetNextNode (Private)

#Region "CDtmDocParameterList.GetFirstChildNode (Private)"

    ''' <summary>
    ''' Returns the first child that is IsPrintable at the mirror's user level. Returns Nothing when
    ''' there are no children, PrintChilds is off, or no child is visible.
    ''' </summary>
    Private Function GetFirstChildNode(aNode As CDtmGroup) As CDtmGroup

        Dim lCurrentLevel As Integer

        If aNode Is Nothing Then
            Return Nothing
        End If

        If aNode.ChildCount = 0 Then
            Return Nothing
        End If

        If Not m_DtmFunctionCall.PrintChilds Then
            Return Nothing
        End If

        Dim lItems As Boolean = False
        lCurrentLevel = m_Mirror.UserLevel

        ' Children are tried in index order, and the first printable one is returned.
        For lIdx As Integer = 0 To aNode.ChildCount - 1

            GetFirstChildNode = CType(aNode.GetChild(lIdx), CDtmGroup)

            If lItems Then
                Return GetFirstChildNode
            End If

            If GetFirstChildNode.IsPrintable(lCurrentLevel) Then
                Return GetFirstChildNode
            End If

        Next lIdx

        Return Nothing

    End Function  'GetFirstChildNode (Private)

#End Region  'CDtmDocParameterList.GetFirstChildNode (Private)

#Region "CDtmDocParameterList.GetNextSiblingNode (Private)"

    ''' <summary>
    ''' Returns the next sibling that is IsPrintable, skipping hidden ones, or Nothing when none is
    ''' left. aNode must not be Nothing.
    ''' </summary>
    Private Function GetNextSiblingNode(aNode As CDtmGroup) As CDtmGroup

        Dim lCurrentLevel As Integer
        ' Starts at the direct next sibling, so aNode itself is never returned. When the sibling
        ' chain runs out, the function value is still Nothing.
        GetNextSiblingNode = aNode.NextSibling
        Dim lItems As Boolean = False
        lCurrentLevel = m_Mirror.UserLevel
        While GetNextSiblingNode IsNot Nothing

            If lItems Then
                Return GetNextSiblingNode
            End If

            If GetNextSiblingNode.IsPrintable(lCurrentLevel) Then
                Return GetNextSiblingNode
            End If

            'continue with sibling
            GetNextSiblingNode = GetNextSiblingNode.NextSibling

        End While

    End Function  'GetNextSiblingNode (Private)

#End Region 'CDtmDocParameterList.GetNextSiblingNode (Private)

#Region "CDtmDocParameterList.Initialize (Private)"

    ''' <summary>
    ''' Resets the cursor to the group entry of m_CurrentNode and leaves m_CurrentNode unchanged.
    ''' </summary>
    Private Sub Initialize()

        m_CurrentChildNode = Nothing
        m_CurrNodeItem = Nothing
        m_CurrSeparator = Nothing

    End Sub  'Initialize (Private)

#End Region  'CDtmDocParameterList.Initialize (Private)

#Region "CDtmDocParameterList.GetNodeItemLabel (Private)"

    ''' <summary>
    ''' Gets the UI label of a parameter or separator through the item's Accessor. Any other item,
    ''' or one without a parameter or separator object, gives an empty string.
    ''' </summary>
    Private Function GetNodeItemLabel(aNodeItem As CDtmGroupItem) As String

        If aNodeItem Is Nothing Then
            Return String.Empty
        End If

        If aNodeItem.IsParameter Then

            Dim lParameter As MIDETRA.DTM.GUI.Interface.Remoting.IGUIParameter = aNodeItem.GetParameter

            If lParameter Is Nothing Then
                Return String.Empty
            End If

            Return lParameter.UiLabel(aNodeItem.Accessor)

        ElseIf aNodeItem.IsSeparator Then

            Dim lSeparator As MIDETRA.DTM.GUI.Interface.Remoting.IGUISeparator = aNodeItem.GetSeparator

            If lSeparator Is Nothing Then
                Return String.Empty
            End If

            Return lSeparator.UiLabel(aNodeItem.Accessor)

        End If

        Return String.Empty

    End Function

#End Region 'CDtmDocParameterList.GetNodeItemLabel (Private)

#Region "CDtmDocParameterList.GetNodeItemName (Private)"

    ''' <summary>
    ''' Same dispatch as GetNodeItemLabel, but it returns the Name used in paths rather than the UI
    ''' label.
    ''' </summary>
    Private Function GetNodeItemName(aNodeItem As CDtmGroupItem) As String

        If aNodeItem Is Nothing Then
            Return String.Empty
        End If

        If aNodeItem.IsParameter Then

            Dim lParameter As MIDETRA.DTM.GUI.Interface.Remoting.IGUIParameter = aNodeItem.GetParameter

            If lParameter Is Nothing Then
                Return String.Empty
            End If

            Return lParameter.Name

        ElseIf aNodeItem.IsSeparator Then

            Dim lSeparator As MIDETRA.DTM.GUI.Interface.Remoting.IGUISeparator = aNodeItem.GetSeparator

            If lSeparator Is Nothing Then
                Return String.Empty
            End If

            Return lSeparator.Name

        End If

        Return String.Empty

    End Function

#End Region 'CDtmDocParameterList.GetNodeItemName (Private)

#Region "CDtmDocParameterList.GetParameterValue (Private)"

    ''' <summary>
    ''' CType to IRTParameter throws InvalidCastException if the parameter object does not implement
    ''' that interface. A null parameter gives Nothing.
    ''' </summary>
    Private Function GetParameterValue(aNodeItem As CDtmGroupItem) As Object

        If Not IsParameter(aNodeItem) Then
            Return Nothing
        End If

        Dim lParameter As IRTParameter = CType(aNodeItem.GetParameter, IRTParameter)

        If lParameter Is Nothing Then
            Return Nothing
        End If

        Return lParameter.Value

    End Function  'GetParameterValue (Private)

#End Region  'CDtmDocParameterList.GetParameterValue (Private)

#Region "CDtmDocParameterList.SetParameterValue (Private)"

    ''' <summary>
    ''' Indexed by item. Reads from or writes to an item that is not a parameter, or that has no
    ''' parameter object, give Nothing or are dropped without an error.
    ''' </summary>
    Private Property ParameterValue(aNodeItem As CDtmGroupItem) As Object
        Get

            If Not IsParameter(aNodeItem) Then
                Return Nothing
            End If

            Dim lParameter As IRTParameter = CType(aNodeItem.GetParameter, IRTParameter)

            If lParameter Is Nothing Then
                Return Nothing
            End If

            Return lParameter.Value

        End Get

        Set(value As Object)

            If Not IsParameter(aNodeItem) Then
                Exit Property
            End If

            Dim lParameter As IRTParameter = CType(aNodeItem.GetParameter, IRTParameter)

            If lParameter Is Nothing Then
                Exit Property
            End If

            lParameter.Value = value

        End Set
    End Property  'SetParameterValue (Private)

#End Region 'CDtmDocParameterList.SetParameterValue (Private)

#Region "CDtmDocParameterList.IsExistingSeparatorChanged (Private)"

    ''' <summary>
    ''' True only when both arguments are separators and they are different objects. If either one
    ''' is not a separator, the result is False.
    ''' </summary>
    Private Function IsExistingSeparatorChanged(aNewSeparatorItem As CDtmGroupItem, aOldSeparatorItem As CDtmGroupItem) As Boolean

        If IsSeparator(aNewSeparatorItem) And IsSeparator(aOldSeparatorItem) Then

            If Not (aNewSeparatorItem Is aOldSeparatorItem) Then
                Return True
            End If

        End If

        Return False

    End Function  'IsExistingSeparatorChanged (Private)

#End Region 'CDtmDocParameterList.IsExistingSeparatorChanged (Private)

#Region "CDtmDocParameterList.First (IRTParameterList)"

    ''' <summary>
    ''' Positions the cursor on the root's group entry and returns the list itself. If the root is
    ''' not printable at the user level, m_CurrentNode keeps its earlier value, so on a new list
    ''' First returns Nothing.
    ''' </summary>
    Function First() As IRTParameter Implements IRTParameterList.First

        Dim lCurrentLevel As Integer
        lCurrentLevel = m_Mirror.UserLevel
        If m_RootNode.IsPrintable(lCurrentLevel) Then
            m_CurrentNode = m_RootNode
        End If
        ' Runs after the root is chosen, so the item and separator left by an earlier walk are
        ' cleared.
        Initialize()

        If m_CurrentNode Is Nothing Then
            Return Nothing
        End If

        Return Me

    End Function  'First (IRTParameterList)

#End Region  'CDtmDocParameterList.First (IRTParameterList)

#Region "CDtmDocParameterList.FirstChildOf (IRTParameterList)"

    ''' <summary>
    ''' Descends one level from the cursor. From a separator it goes to the parameter right after
    ''' it. From a group entry it goes to the group's first visible item, or, if the group has none,
    ''' into a new sub list on the first printable child group. Returns Nothing when there is
    ''' nothing below.
    ''' </summary>
    Function FirstChildOf(aCurrent As IRTParameter) As IRTParameter Implements IRTParameterList.FirstChildOf

        Dim lItem As CDtmGroupItem

        If Not TypeOf aCurrent Is CDtmDocParameterList Then
            Return Nothing
        End If

        ' A call made on one list with another list's cursor is passed to that list, where
        ' aCurrent is Me.
        If (Not (aCurrent Is Me)) Then
            Dim lParamList As CDtmDocParameterList = CType(aCurrent, CDtmDocParameterList)
            Return lParamList.FirstChildOf(aCurrent)
        End If

        ' find first parameter in current node
        ' if we reached a separator we will search for a parameter as well
        If IsSeparator(m_CurrNodeItem) Then

            ' Only a parameter directly after the separator counts as its child. A following
            ' separator, or the end of the items, gives Nothing.
            lItem = GetNextNodeItem(m_CurrentNode, m_CurrNodeItem, False)

            If IsParameter(lItem) Then

                m_CurrNodeItem = lItem

                Return Me

            End If

        Else

            lItem = GetNextNodeItem(m_CurrentNode, m_CurrNodeItem, True)

            If lItem IsNot Nothing Then

                m_CurrNodeItem = lItem

                If IsSeparator(m_CurrNodeItem) Then
                    ' Recording the separator opens its run, so the parameters reached from it
                    ' carry its name in their paths.
                    m_CurrSeparator = m_CurrNodeItem
                End If

                Return Me

            End If

            Dim lNode As CDtmGroup

            lNode = GetFirstChildNode(m_CurrentNode)

            If lNode IsNot Nothing Then
                m_CurrentChildNode = lNode
                ' The parent keeps its position, and the returned sub list walks the child group.
                Return New CDtmDocParameterList(Me, m_CurrentChildNode)
            End If

        End If

        'no first child node found
        FirstChildOf = Nothing

    End Function  'FirstChildOf (IRTParameterList)

#End Region  'CDtmDocParameterList.FirstChildOf (IRTParameterList)

#Region "CDtmDocParameterList.Lookup (IRTParameterList)"

    Function Lookup(aFullName As String) As IRTParameter Implements IRTParameterList.Lookup

        Return Nothing

    End Function  'Lookup (IRTParameterList)

#End Region  'CDtmDocParameterList.Lookup (IRTParameterList)

    ReadOnly Property ParameterNames As String() Implements IRTParameterList.ParameterNames
        Get
            Return New String() {}
        End Get
    End Property  'ParameterNames (IRTParameterList)

#Region "CDtmDocParameterList.NextOf (IRTParameterList)"

    ''' <summary>
    ''' Moves the cursor to the next element at the same level. Returns Me when the cursor moved
    ''' within the group or on to a sibling group, a new sub list when the group's items are used up
    ''' and a printable child group follows, and Nothing when the level ends.
    ''' </summary>
    Function NextOf(aCurrent As IRTParameter) As IRTParameter Implements IRTParameterList.NextOf

        If Not TypeOf aCurrent Is CDtmDocParameterList Then
            Return Nothing
        End If

        If (Not (aCurrent Is Me)) Then
            Dim lParamList As CDtmDocParameterList = CType(aCurrent, CDtmDocParameterList)
            Return lParamList.NextOf(aCurrent)
        End If

        'find next parameter, directory or separator
        'if not, next item can be only siblings or parents of the current node
        If IsParameter(m_CurrNodeItem) Or IsSeparator(m_CurrNodeItem) Then
            'does the current node item match to current parameter from the script:
            If GetNodeItemFullName(m_CurrentNode, m_CurrSeparator, m_CurrNodeItem) = aCurrent.FullName Then

                Dim lItem As CDtmGroupItem = GetNextNodeItem(m_CurrentNode, m_CurrNodeItem, False)

                If lItem IsNot Nothing Then

                    If IsSeparator(m_CurrNodeItem) Then
                        'current item is a separator
                        If IsParameter(lItem) Then
                            'next item is a parameter:
                            m_CurrNodeItem = lItem

                            Return Me

                        ElseIf IsSeparator(lItem) Then

                            ' A following separator starts a new run and replaces the open one.
                            m_CurrNodeItem = lItem
                            m_CurrSeparator = m_CurrNodeItem

                            Return Me

                        End If

                    ElseIf IsParameter(m_CurrNodeItem) Then
                        'current item is a parameter:
                        If IsParameter(lItem) Then
                            'next node item is a parameter:
                            m_CurrNodeItem = lItem

                            Return Me

                        ElseIf IsSeparator(lItem) Then
                            'next item is a separator:
                            If (m_CurrSeparator IsNot Nothing) AndAlso IsExistingSeparatorChanged(lItem, m_CurrSeparator) Then
                                m_CurrSeparator = Nothing

                                Return Nothing

                            Else

                                m_CurrNodeItem = lItem
                                m_CurrSeparator = m_CurrNodeItem

                                Return Me

                            End If

                        End If

                    End If

                Else

                    'no next item exists:

                    If IsSeparator(m_CurrNodeItem) Then
                        ' A separator with nothing after it closes here, and the walk goes on to
                        ' the child groups.
                        m_CurrSeparator = Nothing

                    ElseIf IsParameter(m_CurrNodeItem) Then
                        ' The last parameter of a separator's run first returns Nothing to end the
                        ' run. The next NextOf call, now without an open separator, reaches the
                        ' child-group step below.
                        If (m_CurrSeparator IsNot Nothing) Then
                            m_CurrSeparator = Nothing

                            Return Nothing

                        End If

                    End If

                    ' Clears the item so this list and the state copied into the sub list both
                    ' stand on group entries.
                    m_CurrNodeItem = Nothing

                    'search for child node of current node
                    Dim lNode As CDtmGroup = GetFirstChildNode(m_CurrentNode)

                    'create a sub parameter list pointing to child node
                    If lNode IsNot Nothing Then
                        m_CurrentChildNode = lNode
                        Return New CDtmDocParameterList(Me, m_CurrentChildNode)
                    End If

                    Return Nothing

                End If

            End If

        ElseIf m_CurrentNode IsNot Nothing Then

            ' The walk ends at the root level and never moves to the root's siblings.
            If m_CurrentNode Is m_RootNode Then

                Return Nothing

            End If

            ' Sibling groups reuse this same object: only m_CurrentNode changes, and the item
            ' stays Nothing, so the sibling's group entry comes next.
            Dim lNode As CDtmGroup = GetNextSiblingNode(m_CurrentNode)

            If lNode IsNot Nothing Then

                m_CurrentNode = lNode

                Return Me

            End If

        End If

        Return Nothing

    End Function  'NextOf (IRTParameterList)

#End Region  'CDtmDocParameterList.NextOf (IRTParameterList)

#Region "CDtmDocParameterList.FullName (IRTParameter)"

    ''' <summary>
    ''' A group entry gets its IdPath with a leading and a trailing separator. A separator gets its
    ''' path with a trailing separator, and a parameter gets a path that includes the open
    ''' separator. With no group set, the result is empty.
    ''' </summary>
    ReadOnly Property FullName As String Implements IRTParameter.FullName
        Get

            FullName = String.Empty

            If IsDirectoryOrSeparator(m_CurrentNode, m_CurrNodeItem) Then

                If IsSeparator(m_CurrNodeItem) Then
                    FullName = GetNodeItemFullName(m_CurrentNode, Nothing, m_CurrNodeItem)
                    CRTParameterPath.SupplyTrailingSeparator(FullName)
                    Return FullName
                Else

                    FullName = m_CurrentNode.IdPath(m_RootNode)
                    CRTParameterPath.SupplyLeadingSeparator(FullName)
                    CRTParameterPath.SupplyTrailingSeparator(FullName)
                    Return FullName
                End If
            End If

            If IsParameter(m_CurrNodeItem) Then

                FullName = GetNodeItemFullName(m_CurrentNode, m_CurrSeparator, m_CurrNodeItem)

                Return FullName

            End If

            Return String.Empty

        End Get
    End Property 'FullName (IRTParameter)

#End Region  'CDtmDocParameterList.FullName (IRTParameter)

#Region "CDtmDocParameterList.IsDirectory (IRTParameter)"

    ReadOnly Property IsDirectory As Boolean Implements IRTParameter.IsDirectory
        Get

            Return IsDirectoryOrSeparator(m_CurrentNode, m_CurrNodeItem)

        End Get
    End Property  'IsDirectory (IRTParameter)

#End Region  'CDtmDocParameterList.IsDirectory (IRTParameter)

#Region "CDtmDocParameterList.Label (IRTParameter)"

    ''' <summary>
    ''' A separator is shown framed as "--- label ---", a group entry by its UI label path from the
    ''' root, and a parameter by its own UI label.
    ''' </summary>
    ReadOnly Property Label As String Implements IRTParameter.Label
        Get

            If IsDirectoryOrSeparator(m_CurrentNode, m_CurrNodeItem) Then

                If IsSeparator(m_CurrNodeItem) Then
                    Return "--- " + GetNodeItemLabel(m_CurrNodeItem) + " ---"
                Else
                    Return m_CurrentNode.UiLabelPath(m_RootNode)
                End If
            End If

            If IsParameter(m_CurrNodeItem) Then

                Return GetNodeItemLabel(m_CurrNodeItem)

            End If

            Return String.Empty

        End Get
    End Property  'Label (IRTParameter)

#End Region  'CDtmDocParameterList.Label (IRTParameter)

#Region "CDtmDocParameterList.ReadFromDtmVariable (IRTParameter)"

    ''' <summary>
    ''' Passes the call to the CDtmParameter behind the current item and returns False on group
    ''' entries and separators. CType throws if the parameter object is not a CDtmParameter.
    ''' </summary>
    Function ReadFromDtmVariable(aDOMNode As XmlElement) As Boolean Implements IRTParameter.ReadFromDtmVariable

        If Not IsParameter(m_CurrNodeItem) Then
            Return False
        End If

        Dim lParameter As CDtmParameter = CType(m_CurrNodeItem.GetParameter, CDtmParameter)

        If lParameter Is Nothing Then
            Return False
        End If

        Return lParameter.ReadFromDtmVariable(aDOMNode)

    End Function  'ReadFromDtmVariable (IRTParameter)

#End Region  'CDtmDocParameterList.ReadFromDtmVariable (IRTParameter)

#Region "CDtmDocParameterList.Value (IRTParameter)"

    ''' <summary>
    ''' Both the getter and the setter act only on parameter items. On group entries and separators
    ''' the getter returns Nothing and the setter does nothing.
    ''' </summary>
    Property Value As Object Implements IRTParameter.Value

        Get

            If Not IsParameter(m_CurrNodeItem) Then
                Return Nothing
            End If

            Return GetParameterValue(m_CurrNodeItem)

        End Get

        Set(value As Object)

            If Not IsParameter(m_CurrNodeItem) Then
                Exit Property
            End If

            ParameterValue(m_CurrNodeItem) = value

        End Set

    End Property  'Value (IRTParameter)

#End Region 'CDtmDocParameterList.Value (IRTParameter)

#Region "CDtmDocParameterList.WriteToDocVariable (IRTParameter)"

    ''' <summary>
    ''' The name attribute, which carries the parameter's UI label, is added only after the
    ''' parameter has written itself successfully. A failed write returns False without it.
    ''' </summary>
    Function WriteToDocVariable(aDOMNode As XmlElement) As Boolean Implements IRTParameter.WriteToDocVariable

        If Not IsParameter(m_CurrNodeItem) Then
            Return False
        End If

        Dim lParameter As CDtmParameter = CType(m_CurrNodeItem.GetParameter, CDtmParameter)

        If lParameter Is Nothing Then
            Return False
        End If

        If Not lParameter.WriteToDocVariable(aDOMNode) Then
            Return False
        End If

        m_XmlHelpers.AddAttribute("name", Me.Label, aDOMNode, "x-schema:FDTDataTypesSchema.xml")

        Return True

    End Function  'WriteToDocVariable (IRTParameter)

#End Region  'CDtmDocParameterList.WriteToDocVariable (IRTParameter)

#Region "CDtmDocParameterList.WriteToDtmVariable (IRTParameter)"

    ''' <summary>
    ''' Same checks as ReadFromDtmVariable, in the write direction.
    ''' </summary>
    Function WriteToDtmVariable(aDOMNode As XmlElement) As Boolean Implements IRTParameter.WriteToDtmVariable

        If Not IsParameter(m_CurrNodeItem) Then
            Return False
        End If

        Dim lParameter As CDtmParameter = CType(m_CurrNodeItem.GetParameter, CDtmParameter)

        If lParameter Is Nothing Then
            Return False
        End If

        Return lParameter.WriteToDtmVariable(aDOMNode)

    End Function  'WriteToDtmVariable (IRTParameter)

#End Region  'CDtmDocParameterList.WriteToDtmVariable (IRTParameter)

End Class  'CDtmDocParameterList

#End Region  'CDtmDocParameterList

#Region "CDtmFdtCommunicationInterface"

''' <summary>
''' Only passes the runtime context to CRTFdtCommunicationInterface.
''' </summary>
<ComVisible(False)>
Public Class CDtmFdtCommunicationInterface
    Inherits CRTFdtCommunicationInterface

#Region "CDTMFdtCommunicationInterface.New - Constructor"

    Public Sub New(aRTContext As CRTContext)
        MyBase.New(aRTContext)
    End Sub  'New

#End Region  'CDTMFdtCommunicationInterface.New - Constructor

End Class  'CDtmFdtCommunicationInterface

#End Region  'CDtmFdtCommunicationInterface

#Region "Namespace End"

#End Region
