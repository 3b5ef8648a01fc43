' Stand-in for the outside assembly MIDETRA.DTM.Model.DataModel: the group tree (groups, group items, separators).
Namespace MIDETRA.DTM.Model.DataModel

    ''' <summary>
    ''' Access of a group item to the group that owns it.
    ''' </summary>
    Public Interface IGroupItemAccessor
    End Interface

    ''' <summary>
    ''' A node of the group tree, with its items (parameters and separators) and its properties
    ''' and dependencies from the device description.
    ''' </summary>
    Public MustInherit Class CGroup
        Inherits Global.ICS.Libraries.ProcessModel.CProcessGroup
        Implements IGroupItemAccessor

        Protected m_GlobalData As IMirrorGlobalData
        Private ReadOnly m_Items As New System.Collections.Generic.List(Of CGroupItem)
        Private m_Desc As System.Xml.XmlElement

        ''' <summary>
        ''' Takes id and items from the description's Group element and hangs the group under
        ''' aParent. A Parameter element names a mirror parameter ("Block.Name"), a Separator
        ''' element a separator; each becomes an item through CreateGroupItem.
        ''' </summary>
        Friend Sub Load(ByVal aDesc As System.Xml.XmlElement, ByVal aParent As CGroup, ByVal aParameters As System.Collections.Generic.Dictionary(Of String, CParameter))
            m_Desc = aDesc
            m_Id = aDesc.GetAttribute("Id")
            m_Parent = aParent
            If aParent IsNot Nothing Then aParent.m_Children.Add(Me)
            For Each lNode As System.Xml.XmlElement In aDesc.SelectNodes("Parameter|Separator")
                Dim lItem As CGroupItem = CreateGroupItem()
                lItem.m_Desc = lNode
                If lNode.Name = "Separator" Then
                    lItem.m_Separator = CreateSeparator(lNode.GetAttribute("Name"))
                    lItem.m_Separator.m_strText = lNode.GetAttribute("Text")
                Else
                    If Not aParameters.TryGetValue(lNode.GetAttribute("Name"), lItem.m_Parameter) Then Continue For
                End If
                m_Items.Add(lItem)
            Next
        End Sub

        Protected Sub New()
            MyBase.New()
        End Sub

        Public Sub New(ByVal aGlobalData As IMirrorGlobalData)
            MyBase.New()
            m_GlobalData = aGlobalData
        End Sub

        Protected Sub New(ByVal aGroup As CGroup, ByVal aProvider As Global.ICS.Libraries.Core.ICloneProvider)
            MyBase.New()
            m_GlobalData = aGroup.m_GlobalData
            Throw New NotImplementedException()
        End Sub

#Region " Factories "

        Protected MustOverride Function CreateGroupItem() As CGroupItem

        Protected MustOverride Function CreateSeparator(ByVal astrName As String) As CSeparator

        Public MustOverride Function SelfClone(ByVal aProvider As Global.ICS.Libraries.Core.ICloneProvider) As Global.ICS.Libraries.Core.ICloneSource

#End Region

#Region " Tree "

        ''' <summary>
        ''' The next child of the parent, after the last one the first again; Nothing for the root.
        ''' </summary>
        Public Function Successor() As CGroup
            If m_Parent Is Nothing Then Return Nothing
            Return CType(m_Parent.GetChild((m_Parent.m_Children.IndexOf(Me) + 1) Mod m_Parent.ChildCount), CGroup)
        End Function

        Public ReadOnly Property Items() As System.Collections.Generic.List(Of CGroupItem)
            Get
                Return m_Items
            End Get
        End Property

        ''' <summary>
        ''' The item of the parameter (by its Name); Nothing when the group has none.
        ''' </summary>
        Public Function GetItemOfParameter(ByVal astrParameterName As String) As CGroupItem
            Return m_Items.Find(Function(aItem As CGroupItem) aItem.IsParameter AndAlso aItem.m_Parameter.Name = astrParameterName)
        End Function

        Public Function GetItemOfSeparator(ByVal astrSeparatorName As String) As CGroupItem
            Return m_Items.Find(Function(aItem As CGroupItem) aItem.IsSeparator AndAlso aItem.m_Separator.Name = astrSeparatorName)
        End Function

#End Region

#Region " Texts and properties "

        Public ReadOnly Property Name() As String
            Get
                Return m_Desc.GetAttribute("Name")
            End Get
        End Property

        Public ReadOnly Property Text() As String
            Get
                Return GetPropertyString("Name")
            End Get
        End Property

        ''' <summary>
        ''' The group's label: its Name translated (Text).
        ''' </summary>
        Public ReadOnly Property UiLabel() As String
            Get
                Return Text
            End Get
        End Property

        Public ReadOnly Property HelpID() As String
            Get
                Return m_Desc.GetAttribute("HelpID")
            End Get
        End Property

        ''' <summary>
        ''' The attribute of the group's description, a text reference translated.
        ''' </summary>
        Public Function GetPropertyString(ByVal astrProperty As String) As String
            Return CType(m_GlobalData, Global.MIDETRA.DTM.Model.DataServer.CMirror).Translate(m_Desc.GetAttribute(astrProperty))
        End Function

        ''' <summary>
        ''' The attribute of the description of the item with that key; "" when there is none.
        ''' </summary>
        Public Function GetPropertyString(ByVal astrItemKey As String, ByVal astrProperty As String) As String
            Dim lItem As CGroupItem = m_Items.Find(Function(aItem As CGroupItem) aItem.Key = astrItemKey)
            If lItem Is Nothing Then Return String.Empty
            Return CType(m_GlobalData, Global.MIDETRA.DTM.Model.DataServer.CMirror).Translate(lItem.m_Desc.GetAttribute(astrProperty))
        End Function

        ''' <summary>
        ''' A dependency of the group: the attribute of that name ("" when absent).
        ''' </summary>
        Public Function GetStringDepend(ByVal astrName As String) As String
            Return m_Desc.GetAttribute(astrName)
        End Function

        Public Function IsControl(ByVal astrName As String) As Boolean
            Return m_Desc.HasAttribute(astrName)
        End Function

        ''' <summary>
        ''' The private function that the attribute of that name names; Nothing without it.
        ''' </summary>
        Public Function GetExternalControlDepend(ByVal astrName As String) As Global.MIDETRA.DTM.Model.PrivateFunctions.CFunctionDepend
            If Not m_Desc.HasAttribute(astrName) Then Return Nothing
            Return New Global.MIDETRA.DTM.Model.PrivateFunctions.CFunctionDepend(m_Desc.GetAttribute(astrName))
        End Function

        ''' <summary>
        ''' The display value of the group's parameter of that Name as the instance data set holds
        ''' it, i.e. from before the clients' changes still recorded; "" when the group has none.
        ''' </summary>
        Public Function GetPersistentValue(ByVal astrParameterName As String) As String
            Dim lItem As CGroupItem = GetItemOfParameter(astrParameterName)
            If lItem Is Nothing Then Return String.Empty
            Dim lValue As Global.ICS.Libraries.ProcessModel.CProcessValue = CType(m_GlobalData, Global.ICS.Libraries.ProcessModel.CProcessMirror).GetRecordedValue(lItem.m_Parameter)
            Return lItem.m_Parameter.GetClassDisplayValue(If(lValue, lItem.m_Parameter.Value))
        End Function

        ''' <summary>
        ''' The mirror's application environment.
        ''' </summary>
        Public ReadOnly Property Environment() As CAppEnvironment
            Get
                Return CType(CType(m_GlobalData, Global.MIDETRA.DTM.Model.DataServer.CMirror).Environment, CAppEnvironment)
            End Get
        End Property

#End Region

#Region " State and access "

        ''' <summary>
        ''' Visible from the user level in the description's UserLevel attribute on (without it: always).
        ''' </summary>
        Public Function IsVisible(ByVal anUserLevel As Integer) As Boolean
            Return IsVisible(m_Desc, anUserLevel)
        End Function

        Friend Shared Function IsVisible(ByVal aDesc As System.Xml.XmlElement, ByVal anUserLevel As Integer) As Boolean
            Dim lnLevel As Integer
            Return Not Integer.TryParse(aDesc.GetAttribute("UserLevel"), lnLevel) OrElse anUserLevel >= lnLevel
        End Function

        ''' <summary>
        ''' Shown expanded when the description says Expanded="True" and the group is visible.
        ''' </summary>
        Public Function IsExpanded(ByVal anUserLevel As Integer) As Boolean
            Return m_Desc.GetAttribute("Expanded") = "True" AndAlso IsVisible(anUserLevel)
        End Function

        ''' <summary>
        ''' A parameter item of the group is locked.
        ''' </summary>
        Public Function IsLocked(ByVal anUserLevel As Integer) As Boolean
            Return AnyItem(False, Function(aItem As CGroupItem) aItem.IsLocked(anUserLevel))
        End Function

        ''' <summary>
        ''' True when an item of the group, or with abCheckChildren of a child group, is readable.
        ''' </summary>
        Public Function IsReadable(ByVal anUserLevel As Integer, ByVal abCheckChildren As Boolean) As Boolean
            Return AnyItem(abCheckChildren, Function(aItem As CGroupItem) aItem.IsReadable(anUserLevel))
        End Function

        Public Function IsWriteable(ByVal anUserLevel As Integer, ByVal abCheckChildren As Boolean) As Boolean
            Return AnyItem(abCheckChildren, Function(aItem As CGroupItem) aItem.IsParameter AndAlso aItem.m_Parameter.IsWriteable)
        End Function

        ''' <summary>
        ''' Visible at the user level, with a printable item of its own or a printable child group.
        ''' </summary>
        Public Function IsPrintable(ByVal anUserLevel As Integer) As Boolean
            If Not IsVisible(anUserLevel) Then Return False
            Return AnyItem(False, Function(aItem As CGroupItem) aItem.IsPrintable(anUserLevel)) OrElse m_Children.Exists(Function(aChild As Global.ICS.Libraries.ProcessModel.CProcessGroup) CType(aChild, CGroup).IsPrintable(anUserLevel))
        End Function

        Public Function HasEditableParameters(ByVal anUserLevel As Integer, ByVal abCheckChildren As Boolean) As Boolean
            Return AnyItem(abCheckChildren, Function(aItem As CGroupItem) aItem.IsEditable(anUserLevel))
        End Function

        ''' <summary>
        ''' The parameters of the group's items (with abChildren also of its child groups').
        ''' </summary>
        Friend Function GetParameterList(ByVal abChildren As Boolean) As Global.ICS.Libraries.ProcessModel.CProcessTagList
            Dim lList As New Global.ICS.Libraries.ProcessModel.CProcessTagList
            AnyItem(abChildren, Function(aItem As CGroupItem)
                                    If aItem.IsParameter Then lList.Add(aItem.m_Parameter)
                                    Return False
                                End Function)
            Return lList
        End Function

        Private Function AnyItem(ByVal abCheckChildren As Boolean, ByVal aTest As System.Predicate(Of CGroupItem)) As Boolean
            If m_Items.Exists(aTest) Then Return True
            If abCheckChildren Then
                For Each lChild As CGroup In m_Children
                    If lChild.AnyItem(False, aTest) Then Return True
                Next
            End If
            Return False
        End Function

        ''' <summary>
        ''' A parameter of the group or of a child group is invalid.
        ''' </summary>
        Public ReadOnly Property IsInvalid() As Boolean
            Get
                Return AnyItem(True, Function(aItem As CGroupItem) aItem.IsParameter AndAlso aItem.m_Parameter.IsInvalid)
            End Get
        End Property

        ''' <summary>
        ''' A parameter of the group or of a child group is modified.
        ''' </summary>
        Public ReadOnly Property IsModified() As Boolean
            Get
                Return AnyItem(True, Function(aItem As CGroupItem) aItem.IsParameter AndAlso aItem.m_Parameter.IsModified)
            End Get
        End Property

        ''' <summary>
        ''' A parameter holds a modified value that is invalid (with abCheckWriteable: a writeable one).
        ''' </summary>
        Public Function IsInvalidModified(ByVal abCheckChildren As Boolean, ByVal anUserLevel As Integer, ByVal abCheckWriteable As Boolean) As Boolean
            Return AnyItem(abCheckChildren, Function(aItem As CGroupItem) aItem.IsParameter AndAlso aItem.m_Parameter.IsInvalidModified AndAlso (Not abCheckWriteable OrElse aItem.m_Parameter.IsWriteable))
        End Function

        Public Function IsValidModified(ByVal abCheckChildren As Boolean, ByVal anUserLevel As Integer) As Boolean
            Return AnyItem(abCheckChildren, Function(aItem As CGroupItem) aItem.IsParameter AndAlso aItem.m_Parameter.IsModified AndAlso Not aItem.m_Parameter.IsInvalid)
        End Function

        ''' <summary>
        ''' The client begins to edit the group: each of its parameters begins (DoPreEdit); True
        ''' when every one did.
        ''' </summary>
        Public Function DoPreEdit(ByVal astrClient As String) As Boolean
            Return Not AnyItem(False, Function(aItem As CGroupItem) aItem.IsParameter AndAlso Not aItem.m_Parameter.DoPreEdit(astrClient))
        End Function

        ''' <summary>
        ''' The client ends its edit of the group: each of its parameters ends (DoPostEdit).
        ''' </summary>
        Public Function DoPostEdit(ByVal astrClient As String) As Boolean
            Return Not AnyItem(False, Function(aItem As CGroupItem) aItem.IsParameter AndAlso Not aItem.m_Parameter.DoPostEdit(astrClient))
        End Function

#End Region

    End Class

    ''' <summary>
    ''' An item of a group: a parameter or a separator.
    ''' </summary>
    Public Class CGroupItem

        Private m_Accessor As IGroupItemAccessor
        Friend m_Parameter As CParameter
        Friend m_Separator As CSeparator
        Friend m_Desc As System.Xml.XmlElement

        Public Sub New(ByVal aAccessor As IGroupItemAccessor)
            MyBase.New()
            m_Accessor = aAccessor
        End Sub

        Protected Sub New(ByVal aItem As CGroupItem, ByVal aProvider As Global.ICS.Libraries.Core.ICloneProvider)
            MyBase.New()
            Throw New NotImplementedException()
        End Sub

        Public Overridable Function Clone(ByVal aProvider As Global.ICS.Libraries.Core.ICloneProvider) As CGroupItem
            Return New CGroupItem(Me, aProvider)
        End Function

        ''' <summary>
        ''' The name of the item's parameter or separator.
        ''' </summary>
        Public ReadOnly Property Name() As String
            Get
                If m_Parameter IsNot Nothing Then Return m_Parameter.Name
                Return m_Separator.Name
            End Get
        End Property

        ''' <summary>
        ''' The name the group's description gives the item ("Block.Name" or the separator's).
        ''' </summary>
        Public ReadOnly Property Key() As String
            Get
                Return m_Desc.GetAttribute("Name")
            End Get
        End Property

        ''' <summary>
        ''' The group that owns the item.
        ''' </summary>
        Public ReadOnly Property Accessor() As IGroupItemAccessor
            Get
                Return m_Accessor
            End Get
        End Property

        Public ReadOnly Property GetParameter() As CParameter
            Get
                Return m_Parameter
            End Get
        End Property

        Public ReadOnly Property GetSeparator() As CSeparator
            Get
                Return m_Separator
            End Get
        End Property

        Public ReadOnly Property IsParameter() As Boolean
            Get
                Return m_Parameter IsNot Nothing
            End Get
        End Property

        Public ReadOnly Property IsSeparator() As Boolean
            Get
                Return m_Separator IsNot Nothing
            End Get
        End Property

        ''' <summary>
        ''' Visible from the user level in the item's UserLevel attribute on (without it: always), as a group is.
        ''' </summary>
        Public Function IsVisible(ByVal anUserLevel As Integer) As Boolean
            Return CGroup.IsVisible(m_Desc, anUserLevel)
        End Function

        ''' <summary>
        ''' The item's parameter is locked (a state key such as the frame's LOCKED is on).
        ''' </summary>
        Public Function IsLocked(ByVal anUserLevel As Integer) As Boolean
            Return IsParameter AndAlso m_Parameter.IsLocked
        End Function

        ''' <summary>
        ''' A visible parameter that is an action and can be written.
        ''' </summary>
        Public Function IsExecutable(ByVal anUserLevel As Integer) As Boolean
            Return IsParameter AndAlso m_Parameter.IsAction AndAlso m_Parameter.IsWriteable AndAlso IsVisible(anUserLevel)
        End Function

        ''' <summary>
        ''' A writeable parameter is editable, a parameter readable; an item (parameter or separator) is printed where it is visible.
        ''' </summary>
        Public Function IsEditable(ByVal anUserLevel As Integer) As Boolean
            Return IsParameter AndAlso m_Parameter.IsWriteable
        End Function

        Public Function IsReadable(ByVal anUserLevel As Integer) As Boolean
            Return IsParameter AndAlso m_Parameter.IsReadable
        End Function

        Public Function IsPrintable(ByVal anUserLevel As Integer) As Boolean
            Return IsVisible(anUserLevel)
        End Function
    End Class

    ''' <summary>
    ''' A separator between the items of a group.
    ''' </summary>
    Public Class CSeparator

        Private m_Name As String
        Friend m_strText As String
        Protected m_GlobalData As IMirrorGlobalData

        Public Sub New(ByVal astrName As String, ByVal aGlobalData As IMirrorGlobalData)
            MyBase.New()
            m_Name = astrName
            m_GlobalData = aGlobalData
        End Sub

        Protected Sub New(ByVal aSeparator As CSeparator, ByVal aProvider As Global.ICS.Libraries.Core.ICloneProvider)
            MyBase.New()
            m_Name = aSeparator.m_Name
            m_strText = aSeparator.m_strText
            m_GlobalData = aSeparator.m_GlobalData
        End Sub

        Public Overridable Function Clone(ByVal aProvider As Global.ICS.Libraries.Core.ICloneProvider) As CSeparator
            Return New CSeparator(Me, aProvider)
        End Function

        Public ReadOnly Property Name() As String
            Get
                Return m_Name
            End Get
        End Property

        ''' <summary>
        ''' The separator's Text from the group's description, a text reference translated.
        ''' </summary>
        Public ReadOnly Property Label() As String
            Get
                Return CType(m_GlobalData, Global.MIDETRA.DTM.Model.DataServer.CMirror).Translate(m_strText)
            End Get
        End Property

        ''' <summary>
        ''' Text of the separator for the given navigation node: its tooltip there.
        ''' </summary>
        Public ReadOnly Property Item(ByVal aNode As Global.MIDETRA.DTM.GUI.Interface.Remoting.IGUINavigationNode) As String
            Get
                If aNode Is Nothing Then Return String.Empty
                Return aNode.SeparatorToolTipText(m_Name)
            End Get
        End Property
    End Class

End Namespace
