' Stand-in for the outside assembly MIDETRA.DTM.GUI.Interface.Remoting: the navigation tree interfaces that a GUI walks (nodes, node items, parameters, separators, external controls).

Namespace MIDETRA.DTM.GUI.Interface.Remoting

    ''' <summary>
    ''' A node of the navigation tree (a parameter group).
    ''' </summary>
    Public Interface IGUINavigationNode
        ReadOnly Property ChildNode(ByVal aChildNodeIndex As Integer) As IGUINavigationNode
        ReadOnly Property ChildNodeCount() As Integer
        ReadOnly Property NodeItemsCount() As Integer
        Function GetNodeItems() As System.Collections.ArrayList
        Function DoPreEdit(ByVal astrClient As String) As Boolean
        Function DoPostEdit(ByVal astrClient As String) As Boolean
        Function GetParameterPersistentValue(ByVal aParameterName As String) As String
        ReadOnly Property HasEditableParameters(ByVal aUserLevel As Integer, ByVal aNodeChildOption As MIDETRA.DTM.GUI.Interface.NodeChildOption) As Boolean
        ReadOnly Property IsReadable(ByVal aUserLevel As Integer, ByVal aNodeChildOption As MIDETRA.DTM.GUI.Interface.NodeChildOption) As Boolean
        ReadOnly Property IsWriteable(ByVal aUserLevel As Integer, ByVal aNodeChildOption As MIDETRA.DTM.GUI.Interface.NodeChildOption) As Boolean
        ReadOnly Property IsPrintable(ByVal aUserLevel As Integer, ByVal aNodeChildOption As MIDETRA.DTM.GUI.Interface.NodeChildOption) As Boolean
        ReadOnly Property IsDirectMode() As Boolean
        Function IsExpanded(ByVal aUserLevel As Integer) As Boolean
        Function IsInvalidModified(ByVal aCheckChilds As Boolean, ByVal aUserLevel As Integer) As Boolean
        Function IsValidModified(ByVal aCheckChilds As Boolean, ByVal aUserLevel As Integer) As Boolean
        ReadOnly Property IsLocked(ByVal aUserLevel As Integer) As Boolean
        Function IsVisible(ByVal aUserLevel As Integer) As Boolean
        ReadOnly Property Key() As String
        ReadOnly Property Text() As String
        ReadOnly Property UiLabel() As String
        Sub SetParameter(ByVal aParameterName As String, ByVal aUserLevel As Integer, ByVal aValue As String)
        ReadOnly Property State() As MIDETRA.DTM.Model.DataBinding.ParameterState
        ReadOnly Property ToolTipText() As String
        ReadOnly Property ToolTipText(ByVal aParameterName As String) As String
        ReadOnly Property SeparatorToolTipText(ByVal aSeparatorName As String) As String
        ReadOnly Property Environment() As IGUIAppEnvironment
        Function GetExternalControl(Optional ByVal aName As String = "View") As IGUIExternalControl
        ReadOnly Property IsControl(Optional ByVal aName As String = "View") As Boolean
        ReadOnly Property ControlViewOption(Optional ByVal aName As String = "ViewOption") As String
    End Interface

    ''' <summary>
    ''' One item of a navigation node: a parameter or a separator.
    ''' </summary>
    Public Interface IGUINodeItem
        ReadOnly Property GetParameter() As IGUIParameter
        ReadOnly Property GetSeparator() As IGUISeparator
        ReadOnly Property IsParameter() As Boolean
        ReadOnly Property IsSeparator() As Boolean
        ReadOnly Property Name() As String
        Function IsVisible(ByVal anUserLevel As Integer) As Boolean
        Function IsLocked(ByVal anUserLevel As Integer) As Boolean
        Function IsExecutable(ByVal anUserLevel As Integer) As Boolean
        Function IsEditable(ByVal anUserLevel As Integer) As Boolean
        Function IsReadable(ByVal anUserLevel As Integer) As Boolean
    End Interface

    ''' <summary>
    ''' A separator between the parameters of a navigation node.
    ''' </summary>
    Public Interface IGUISeparator
        ReadOnly Property Help() As String
        ReadOnly Property Label() As String
        ReadOnly Property UiLabel(ByVal aNode As IGUINavigationNode) As String
        ReadOnly Property Name() As String
        ReadOnly Property ToolTipText(ByVal aNode As IGUINavigationNode) As String
    End Interface

    ''' <summary>
    ''' A device parameter as a GUI sees it.
    ''' </summary>
    Public Interface IGUIParameter
        ReadOnly Property Name() As String
        ReadOnly Property ShortName() As String
        ReadOnly Property Label() As String
        ReadOnly Property UiLabel(ByVal aNode As IGUINavigationNode) As String
        ReadOnly Property Help() As String
        ReadOnly Property ToolTipText(ByVal aNode As IGUINavigationNode) As String
        ReadOnly Property Value() As String
        ReadOnly Property PersistentValue(ByVal aNode As IGUINavigationNode) As String
        ReadOnly Property DefaultValue() As String
        ReadOnly Property TimeStamp() As Date
        ReadOnly Property Unit() As String
        ReadOnly Property Style() As MIDETRA.DTM.Model.DataBinding.ParameterStyle
        ReadOnly Property Source() As MIDETRA.DTM.Model.DataBinding.ParameterSource
        ReadOnly Property State() As MIDETRA.DTM.Model.DataBinding.ParameterState
        ReadOnly Property StateErrorText() As String
        ReadOnly Property IsReadable() As Boolean
        ReadOnly Property IsWriteable() As Boolean
        ReadOnly Property IsAction() As Boolean
        ReadOnly Property IsExecute() As Boolean
        ReadOnly Property IsNumeric() As Boolean
        ReadOnly Property IsUpperCase() As Boolean
        ReadOnly Property IsInvalidModified() As Boolean
        ReadOnly Property IsCommandError() As Boolean
        ReadOnly Property IsCommunicationError() As Boolean
        ReadOnly Property IsDeviceError() As Boolean
        Function IsOutOfRange() As Boolean
        Function IsOutOfRange(ByVal aValue As String) As Boolean
        ReadOnly Property RangeCount() As Integer
        ReadOnly Property RangeMinValueAbsolute() As String
        ReadOnly Property RangeMaxValueAbsolute() As String
        ReadOnly Property RangeMinValues() As String()
        ReadOnly Property RangeMaxValues() As String()
        ReadOnly Property TextLength() As Integer
        ReadOnly Property ValueList() As String()
        ReadOnly Property RawDisplayList() As String()
        ReadOnly Property ValueIconIndex() As Integer
        ReadOnly Property ParameterIconIndex() As Integer
        ReadOnly Property ProtectedByEdit() As Boolean
        Sub SetProtectedByEdit(ByVal abValue As Boolean)
        Function DoPreEdit(ByVal astrClient As String) As Boolean
        Function DoPostEdit(ByVal astrClient As String) As Boolean
        Function GetExternalControl() As IGUIExternalControl
    End Interface

    ''' <summary>
    ''' An external control of a parameter or a node. It declares nothing itself; the data model
    ''' hands out objects that also carry the project's own external control interface.
    ''' </summary>
    Public Interface IGUIExternalControl
    End Interface

End Namespace
