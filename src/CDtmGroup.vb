''' <summary>
''' Adapts the data model's group node for the remoting GUI navigation tree, which walks it by child
''' index, reads its key, text, label, tool tips, state and user-level access flags, and calls pre-
''' and post-edit. Most interface members forward to the inherited CGroup logic, and the base class
''' builds this group's items and separators through the two factory overrides. IdPath and
''' UiLabelPath climb the Parent chain until they reach a root or a chosen ancestor. SelfClone and
''' the protected copy constructor keep clones typed as CDtmGroup. Child nodes are cast to
''' CDtmGroup, so every child in the tree must be one.
''' </summary>
<System.Runtime.InteropServices.ComVisibleAttribute(False)> _
Public Class CDtmGroup
  Inherits MIDETRA.DTM.Model.DataModel.CGroup
  Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUINavigationNode

  Protected Sub New()
    'no instanciation without global data
    MyBase.New()

  End Sub

  ''' <summary>
  ''' Public creation path: the global data handed to the base is later read as m_GlobalData by
  ''' CreateSeparator and by the UiLabel label formatter.
  ''' </summary>
  Public Sub New(ByVal aGlobalData As MIDETRA.DTM.Model.DataModel.IMirrorGlobalData)
    MyBase.New(aGlobalData)
  End Sub

  ''' <summary>
  ''' Copy constructor reached only through SelfClone, so a cloned group stays a CDtmGroup.
  ''' </summary>
  Protected Sub New(ByVal aGroup As CDtmGroup, ByVal aProvider As ICS.Libraries.Core.ICloneProvider)
    MyBase.New(aGroup, aProvider)
  End Sub

  ''' <summary>
  ''' Factory override called by the base class, so every item of this group is a CDtmGroupItem; the
  ''' group itself is passed as the item's accessor.
  ''' </summary>
  Protected Overrides Function CreateGroupItem() As MIDETRA.DTM.Model.DataModel.CGroupItem
    Return New CDtmGroupItem(Me)
  End Function

  ''' <summary>
  ''' Separators get the same global data as their owning group.
  ''' </summary>
  Protected Overrides Function CreateSeparator(ByVal astrName As String) As MIDETRA.DTM.Model.DataModel.CSeparator
    Return New CDtmSeparator(astrName, m_GlobalData)
  End Function

  ''' <summary>
  ''' Builds the path outward, combining each ancestor's Id in front once the walk has moved up to
  ''' it, so the stopping node's own Id is included. Example: C under B under root A gives
  ''' Combine(A, Combine(B, C)); passing B gives Combine(B, C); passing the node itself returns just
  ''' its Id.
  ''' </summary>
  Public Function IdPath(ByVal aSpecificRootNode As CDtmGroup) As String
    Dim strPath As String = Me.Id
    Dim Node As ICS.Libraries.ProcessModel.CProcessGroup = Me
    Dim ReachedSpecificRootNode As Boolean = (Node Is aSpecificRootNode)

    While Not Node Is Nothing AndAlso Not Node.IsRoot AndAlso Not ReachedSpecificRootNode
      Node = Node.Parent
      strPath = MIDETRA.DTM.FDT.Runtime.CRTParameterPath.CombinePaths(Node.Id, strPath)
      ReachedSpecificRootNode = Node Is aSpecificRootNode
    End While

    Return strPath
  End Function

  ''' <summary>
  ''' Only this node's own label is used; ancestors add one "&gt; " each, on top of one for the node
  ''' itself. Example: C under B under root A prefixes "&gt; " three times; a root, or the chosen
  ''' root node itself, gets one.
  ''' </summary>
  Public Function UiLabelPath(ByVal aSpecificRootNode As CDtmGroup) As String
    Dim strLabelPath As String = Me.UiLabel
    Dim nodeIndent As Integer = 1
    Dim Node As ICS.Libraries.ProcessModel.CProcessGroup = Me
    Dim ReachedSpecificRootNode As Boolean = (Node Is aSpecificRootNode)

    While Not Node Is Nothing AndAlso Not Node.IsRoot AndAlso Not ReachedSpecificRootNode
      Node = Node.Parent
      nodeIndent += 1
      ReachedSpecificRootNode = Node Is aSpecificRootNode
    End While

    While nodeIndent > 0
      strLabelPath = "> " + strLabelPath
      nodeIndent -= 1
    End While

    Return strLabelPath
  End Function

  ''' <summary>
  ''' Returns Nothing when there is no successor, when there is no parent, or when the successor is
  ''' the parent's first child. Only a successor other than that first child is returned as a
  ''' sibling.
  ''' </summary>
  Public Function NextSibling() As CDtmGroup
    Dim NextNode As CDtmGroup = Me.Successor()

    If NextNode Is Nothing Then
      Return Nothing
    End If

    Dim ParentNode As CDtmGroup = CType(Me.Parent(), CDtmGroup)

    ' do the test only if parent not reached as root
    If Not ParentNode Is Nothing AndAlso ParentNode.ChildCount >= 0 Then
      Dim FirstChildNode As CDtmGroup = CType(ParentNode.GetChild(0), CDtmGroup)

      ' check if next node is not first child
      If NextNode IsNot FirstChildNode Then

        Return NextNode

      End If
    End If

    Return Nothing
  End Function

#Region "Remoting Interface"

#Region "Remoting methods"

  ''' <summary>
  ''' The three remoting getters read dependency strings under fixed keys through the inherited
  ''' GetStringDepend.
  ''' </summary>
  Public Function GetFdtApplicationId() As String
    Return GetStringDepend("FDT_APPLICATION_ID")
  End Function
  Public Function GetFdtFunctionType() As String
    Return GetStringDepend("FDT_FUNCTION_TYPE")
  End Function
  Public Function GetDtmFunctionState() As String
    Return GetStringDepend("DTM_FUNCTION_STATE")
  End Function

#End Region

#Region "IGUINavigationNode implementations"

  ''' <summary>
  ''' Index is passed straight to GetChild; the result must be a CDtmGroup or the cast throws.
  ''' </summary>
  Protected ReadOnly Property IGUINavigationNode_ChildNode(ByVal aChildNodeIndex As Integer) As MIDETRA.DTM.GUI.Interface.Remoting.IGUINavigationNode Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUINavigationNode.ChildNode
    Get
      Return CType(Me.GetChild(aChildNodeIndex), CDtmGroup)
    End Get
  End Property

  Protected ReadOnly Property IGUINavigationNode_ChildNodeCount() As Integer Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUINavigationNode.ChildNodeCount
    Get
      Return MyBase.ChildCount
    End Get
  End Property

  Public ReadOnly Property NodeItemsCount() As Integer Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUINavigationNode.NodeItemsCount
    Get
      Return Me.Items.Count()
    End Get
  End Property

  ''' <summary>
  ''' ArrayList.Adapter wraps the items list instead of copying it, so changes made through the
  ''' returned list reach this group's Items.
  ''' </summary>
  Public Function GetNodeItems() As System.Collections.ArrayList Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUINavigationNode.GetNodeItems
    Return System.Collections.ArrayList.Adapter(MyBase.Items)
  End Function

  ''' <summary>
  ''' Self asks the base with False as its second argument, and SelfAndOneChildLevel asks it with
  ''' True. OneChildLevel skips this node and asks each child with SelfAndOneChildLevel, stopping at
  ''' the first True. With no children, no match, or any other option, the Get ends without a Return
  ''' and yields False.
  ''' </summary>
  Protected ReadOnly Property IGUINavigationNode_HasReadParameters(ByVal aUserLevel As Integer, ByVal aNodeChildOption As MIDETRA.DTM.GUI.Interface.NodeChildOption) As Boolean Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUINavigationNode.IsReadable
    Get
      Select Case aNodeChildOption
        Case MIDETRA.DTM.GUI.Interface.NodeChildOption.Self
          Return MyBase.IsReadable(aUserLevel, False)

        Case MIDETRA.DTM.GUI.Interface.NodeChildOption.OneChildLevel
          ' check childs
          For idx As Integer = 0 To Me.ChildCount - 1
            Dim ChildNode As CDtmGroup = CType(Me.GetChild(idx), CDtmGroup)

            If ChildNode.IGUINavigationNode_HasReadParameters(aUserLevel, MIDETRA.DTM.GUI.Interface.NodeChildOption.SelfAndOneChildLevel) Then
              Return True
            End If
          Next

        Case MIDETRA.DTM.GUI.Interface.NodeChildOption.SelfAndOneChildLevel
          Return MyBase.IsReadable(aUserLevel, True)
      End Select
    End Get
  End Property

  ''' <summary>
  ''' Same option handling as IsReadable, using the base HasEditableParameters.
  ''' </summary>
  Protected ReadOnly Property IGUINavigationNode_HasEditableParameters(ByVal aUserLevel As Integer, ByVal aNodeChildOption As MIDETRA.DTM.GUI.Interface.NodeChildOption) As Boolean Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUINavigationNode.HasEditableParameters
    Get
      Select Case aNodeChildOption
        Case MIDETRA.DTM.GUI.Interface.NodeChildOption.Self
          Return MyBase.HasEditableParameters(aUserLevel, False)

        Case MIDETRA.DTM.GUI.Interface.NodeChildOption.OneChildLevel
          ' check childs
          For idx As Integer = 0 To Me.ChildCount - 1
            Dim ChildNode As CDtmGroup = CType(Me.GetChild(idx), CDtmGroup)

            If ChildNode.IGUINavigationNode_HasEditableParameters(aUserLevel, MIDETRA.DTM.GUI.Interface.NodeChildOption.SelfAndOneChildLevel) Then
              Return True
            End If
          Next

        Case MIDETRA.DTM.GUI.Interface.NodeChildOption.SelfAndOneChildLevel
          Return MyBase.HasEditableParameters(aUserLevel, True)
      End Select
    End Get
  End Property

  ''' <summary>
  ''' Same option handling as IsReadable, using the base IsWriteable.
  ''' </summary>
  Protected ReadOnly Property IGUINavigationNode_HasWriteParameters(ByVal aUserLevel As Integer, ByVal aNodeChildOption As MIDETRA.DTM.GUI.Interface.NodeChildOption) As Boolean Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUINavigationNode.IsWriteable
    Get
      Select Case aNodeChildOption
        Case MIDETRA.DTM.GUI.Interface.NodeChildOption.Self
          Return MyBase.IsWriteable(aUserLevel, false)

        Case MIDETRA.DTM.GUI.Interface.NodeChildOption.OneChildLevel
          ' check childs
          For idx As Integer = 0 To Me.ChildCount - 1
            Dim ChildNode As CDtmGroup = CType(Me.GetChild(idx), CDtmGroup)

            If ChildNode.IGUINavigationNode_HasWriteParameters(aUserLevel, MIDETRA.DTM.GUI.Interface.NodeChildOption.SelfAndOneChildLevel) Then
              Return True
            End If
          Next

        Case MIDETRA.DTM.GUI.Interface.NodeChildOption.SelfAndOneChildLevel
          Return MyBase.IsWriteable(aUserLevel, true)
      End Select
    End Get
  End Property
  ''' <summary>
  ''' The base IsPrintable takes only the user level, so Self and SelfAndOneChildLevel give the same
  ''' answer; only OneChildLevel differs, by asking the children.
  ''' </summary>
  Protected ReadOnly Property IGUINavigationNode_HasPrintParameters(ByVal aUserLevel As Integer, ByVal aNodeChildOption As MIDETRA.DTM.GUI.Interface.NodeChildOption) As Boolean Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUINavigationNode.IsPrintable
    Get
      Select Case aNodeChildOption
        Case MIDETRA.DTM.GUI.Interface.NodeChildOption.Self
          Return MyBase.IsPrintable(aUserLevel)

        Case MIDETRA.DTM.GUI.Interface.NodeChildOption.OneChildLevel
          ' check childs
          For idx As Integer = 0 To Me.ChildCount - 1
            Dim ChildNode As CDtmGroup = CType(Me.GetChild(idx), CDtmGroup)

            If ChildNode.IGUINavigationNode_HasPrintParameters(aUserLevel, MIDETRA.DTM.GUI.Interface.NodeChildOption.SelfAndOneChildLevel) Then
              Return True
            End If
          Next

        Case MIDETRA.DTM.GUI.Interface.NodeChildOption.SelfAndOneChildLevel
          Return MyBase.IsPrintable(aUserLevel)
      End Select
    End Get
  End Property

  Protected ReadOnly Property IGUINavigationNode_IsLocked(ByVal aUserLevel As Integer) As Boolean Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUINavigationNode.IsLocked
    Get
      Return MyBase.IsLocked(aUserLevel)
    End Get
  End Property

  ''' <summary>
  ''' The key is the node Id, the same value IdPath combines for each level.
  ''' </summary>
  Protected ReadOnly Property IGUINavigationNode_Key() As String Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUINavigationNode.Key
    Get
      Return MyBase.Id()
    End Get
  End Property

  Protected ReadOnly Property IGUINavigationNode_Text() As String Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUINavigationNode.Text
    Get
      Return GetPropertyString("Name")
    End Get
  End Property

  ''' <summary>
  ''' Combines the node text with the HelpID tool tip through the label formatter of the global
  ''' data.
  ''' </summary>
  Protected ReadOnly Property IGUINavigationNode_UiLabel() As String Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUINavigationNode.UiLabel
    Get
      Return m_GlobalData.LabelFormatter.BuildLabel(Me.Text, IGUINavigationNode_ToolTipText)
    End Get
  End Property

  Private Sub IGUINavigationNode_SetParameter(ByVal aParameterName As String, ByVal aUserLevel As Integer, ByVal aValue As String) Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUINavigationNode.SetParameter
    Dim Key As New ICS.Libraries.ProcessModel.CProcessKey(Me.Id, "_PARAMETER", String.Empty)
  End Sub

  ''' <summary>
  ''' Invalid is checked first, so a node that is both invalid and modified reports Invalid; Valid
  ''' is returned only when neither flag is set.
  ''' </summary>
  Private Function ProcessStateToGUIState() As MIDETRA.DTM.Model.DataBinding.ParameterState
    If MyBase.IsInvalid Then
      Return MIDETRA.DTM.Model.DataBinding.ParameterState.Invalid
    ElseIf MyBase.IsModified Then
      Return MIDETRA.DTM.Model.DataBinding.ParameterState.Modified
    Else
      Return MIDETRA.DTM.Model.DataBinding.ParameterState.Valid
    End If
  End Function

  Public ReadOnly Property IGUINavigationNode_State() As MIDETRA.DTM.Model.DataBinding.ParameterState Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUINavigationNode.State
    Get
      Return ProcessStateToGUIState()
    End Get
  End Property

  Public Function IGUINavigationNode_IsVisible(ByVal aUserLevel As Integer) As Boolean Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUINavigationNode.IsVisible
    Return MyBase.IsVisible(aUserLevel)
  End Function

ReadOnly Property IGUINavigationNode_ToolTipText() As String Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUINavigationNode.ToolTipText
  Get
    Return GetPropertyString("HelpID")
  End Get
End Property

''' <summary>
''' Overload of ToolTipText taking a parameter name: a parameter not found in this group gives an
''' empty string, otherwise the HelpID property is read under the owning item's key.
''' </summary>
ReadOnly Property IGUINavigationNode_NodeItemToolTipText(ByVal aParameterName As String) As String Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUINavigationNode.ToolTipText
  Get
    Dim Itm As MIDETRA.DTM.Model.DataModel.CGroupItem = MyBase.GetItemOfParameter(aParameterName)

    If Itm Is Nothing Then
      Return String.Empty
    Else
      Return GetPropertyString(Itm.Key, "HelpID")
    End If
  End Get
End Property

''' <summary>
''' Same lookup for separators, by separator name.
''' </summary>
ReadOnly Property IGUINavigationNode_SeparatorToolTipText(ByVal aSeparatorName As String) As String Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUINavigationNode.SeparatorToolTipText
  Get
    Dim Itm As MIDETRA.DTM.Model.DataModel.CGroupItem = MyBase.GetItemOfSeparator(aSeparatorName)

    If Itm Is Nothing Then
      Return String.Empty
    Else
      Return GetPropertyString(Itm.Key, "HelpID")
    End If
  End Get
End Property

  ''' <summary>
  ''' Without a name, the control asked for is "View".
  ''' </summary>
  Public ReadOnly Property IGUINavigationNode_IsControl(Optional ByVal aName As String = "View") As Boolean Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUINavigationNode.IsControl
    Get
      Return MyBase.IsControl(aName)
    End Get
  End Property

  ''' <summary>
  ''' Without a name, the dependency read is "ViewOption".
  ''' </summary>
  Public ReadOnly Property IGUINavigationNode_GetViewOptionDepend(Optional ByVal aName As String = "ViewOption") As String Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUINavigationNode.ControlViewOption
    Get
      Return MyBase.GetStringDepend(aName)
    End Get
  End Property

  ''' <summary>
  ''' True if node represents a direct mode IoLink device (without a DTM)
  ''' </summary>
  Public ReadOnly Property IGUINavigationNode_IsDirectMode As Boolean Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUINavigationNode.IsDirectMode
    Get
      ' A CDtmGroup is never reported as a direct-mode node.
      Return False
    End Get
  End Property

  ''' <summary>
  ''' Pre- and post-edit pass the client string unchanged to the base and return its result.
  ''' </summary>
  Public Function IGUINavigationNode_DoPreEdit(ByVal astrClient As String) As Boolean Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUINavigationNode.DoPreEdit
    Return MyBase.DoPreEdit(astrClient)
  End Function

  Public Function IGUINavigationNode_DoPostEdit(ByVal astrClient As String) As Boolean Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUINavigationNode.DoPostEdit
    Return MyBase.DoPostEdit(astrClient)
  End Function

  ''' <summary>
  ''' The base environment must be a CDtmAppEnvironment, or the cast throws.
  ''' </summary>
  Protected ReadOnly Property IGUINavigationNode_Environment() As MIDETRA.DTM.GUI.Interface.Remoting.IGUIAppEnvironment Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUINavigationNode.Environment
    Get
      Return CType(MyBase.Environment(), CDtmAppEnvironment)
    End Get
  End Property

  Private Function IGUINavigationNode_GetParameterPersistentValue(ByVal aParameterName As String) As String Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUINavigationNode.GetParameterPersistentValue
    Return MyBase.GetPersistentValue(aParameterName)
  End Function

''' <summary>
''' Each call wraps the dependency in a new CDtmExternalControl, so callers get a separate instance
''' every time.
''' </summary>
Public Function IGUINavigationNode_GetExternalControl(Optional ByVal aName As String = "View") As MIDETRA.DTM.GUI.Interface.Remoting.IGUIExternalControl Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUINavigationNode.GetExternalControl
  Return New CDtmExternalControl(MyBase.GetExternalControlDepend(aName))
End Function

Public Function IGUINavigationNode_IsExpanded(ByVal aUserLevel As Integer) As Boolean Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUINavigationNode.IsExpanded
  Return MyBase.IsExpanded(aUserLevel)
End Function

Public Function IGUINavigationNode_IsInvalidModified(ByVal aCheckChilds As Boolean, ByVal aUserLevel As Integer) As Boolean Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUINavigationNode.IsInvalidModified
  ' The fixed True is the third argument of the base call; the interface exposes only the child
  ' flag and the user level.
  Return MyBase.IsInvalidModified(aCheckChilds, aUserLevel, True)
End Function

Public Function IGUINavigationNode_IsValidModified(ByVal aCheckChilds As Boolean, ByVal aUserLevel As Integer) As Boolean Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUINavigationNode.IsValidModified
  Return MyBase.IsValidModified(aCheckChilds,aUserLevel)
End Function

#End Region

#End Region

  ''' <summary>
  ''' Clone entry point; it goes through the protected copy constructor with the same provider.
  ''' </summary>
  Public Overrides Function SelfClone(ByVal aProvider As ICS.Libraries.Core.ICloneProvider) As ICS.Libraries.Core.ICloneSource
    Return New CDtmGroup(Me, aProvider)
  End Function

End Class
