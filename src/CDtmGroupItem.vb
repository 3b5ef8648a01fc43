''' <summary>
''' Group Tree Item
''' </summary>
<System.Runtime.InteropServices.ComVisibleAttribute(False)> _
Friend Class CDtmGroupItem
  Inherits MIDETRA.DTM.Model.DataModel.CGroupItem
  Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUINodeItem

  ''' <summary>
  ''' CDtmGroup.CreateGroupItem calls this with the owning group as the accessor.
  ''' </summary>
  Public Sub New(ByVal aItem As MIDETRA.DTM.Model.DataModel.IGroupItemAccessor)
    MyBase.New(aItem)
  End Sub

  ''' <summary>
  ''' Copy constructor, reached only from Clone, so cloned items keep this type and its IGUINodeItem
  ''' implementation.
  ''' </summary>
  Protected Sub New(ByVal aItem As MIDETRA.DTM.Model.DataModel.CGroupItem, ByVal aProvider As ICS.Libraries.Core.ICloneProvider)
    MyBase.New(aItem, aProvider)
  End Sub

  ''' <summary>
  ''' The provider is passed on unchanged to the base copy logic.
  ''' </summary>
  Public Overrides Function Clone(ByVal aProvider As ICS.Libraries.Core.ICloneProvider) As MIDETRA.DTM.Model.DataModel.CGroupItem
    Return New CDtmGroupItem(Me, aProvider)
  End Function

#Region "GUINodeItem implementations"

  ''' <summary>
  ''' Shadows hides the base Name so this property can implement IGUINodeItem.Name; it still returns
  ''' the base value.
  ''' </summary>
  Public Shadows ReadOnly Property Name() As String Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUINodeItem.Name
    Get
      Return MyBase.Name()
    End Get
  End Property

  ''' <summary>
  ''' The base parameter and separator are returned directly as their GUI interface types.
  ''' </summary>
  Public ReadOnly Property IGUINodeItem_GetParameter() As MIDETRA.DTM.GUI.Interface.Remoting.IGUIParameter Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUINodeItem.GetParameter
    Get
      Return MyBase.GetParameter
    End Get
  End Property

  Public ReadOnly Property IGUINodeItem_GetSeparator() As MIDETRA.DTM.GUI.Interface.Remoting.IGUISeparator Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUINodeItem.GetSeparator
    Get
      Return MyBase.GetSeparator
    End Get
  End Property

  ''' <summary>
  ''' The type checks come straight from the base item.
  ''' </summary>
  Public ReadOnly Property IGUINodeItem_IsParameter() As Boolean Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUINodeItem.IsParameter
    Get
      Return MyBase.IsParameter()
    End Get
  End Property

  Public ReadOnly Property IGUINodeItem_IsSeparator() As Boolean Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUINodeItem.IsSeparator
    Get
      Return MyBase.IsSeparator()
    End Get
  End Property

  ''' <summary>
  ''' Each access check forwards the user level to the matching base method unchanged, with no extra
  ''' rule added here.
  ''' </summary>
  Public Function IGUINodeItem_IsVisible(ByVal anUserLevel As Integer) As Boolean Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUINodeItem.IsVisible
    Return MyBase.IsVisible(anUserLevel)
  End Function

  Public Function IGuiNodeItem_IsLocked(ByVal anUserLevel As Integer) As Boolean Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUINodeItem.IsLocked
    Return MyBase.IsLocked(anUserLevel)
  End Function

  Public Function IGUINodeItem_IsExecutable(ByVal anUserLevel As Integer) As Boolean Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUINodeItem.IsExecutable
    Return MyBase.IsExecutable(anUserLevel)
  End Function

  Public Function IGUINodeItem_IsEditable(ByVal anUserLevel As Integer) As Boolean Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUINodeItem.IsEditable
    Return MyBase.IsEditable(anUserLevel)
  End Function

  Public Function IGUINodeItem_IsReadable(ByVal anUserLevel As Integer) As Boolean Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUINodeItem.IsReadable
    Return MyBase.IsReadable(anUserLevel)
  End Function

#End Region

End Class
