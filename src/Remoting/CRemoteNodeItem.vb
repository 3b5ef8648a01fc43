' Stub-side wrapper for a GUI node item: each IGUINodeItem member forwards to the wrapped item,
' passing user levels through unchanged. Its creator table pairs the IGUIParameter and
' IGUISeparator types with factories. Those factories build CRemoteParameter or CRemoteSeparator
' child stubs from the item's current GetParameter or GetSeparator value.
Imports MIDETRA.DTM.Remoting
Imports MIDETRA.DTM.GUI.Interface.Remoting

Namespace Remoting
 <System.Runtime.InteropServices.ComVisible(False)> _
 Public Class CRemoteNodeItem : Inherits CRemoteStub
  Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUINodeItem
  Private m_CreatorTable() As CRemoteStub.TItem
  Private m_NodeItem As MIDETRA.DTM.GUI.Interface.Remoting.IGUINodeItem
  Public Sub New(ByVal aNodeItem As MIDETRA.DTM.GUI.Interface.Remoting.IGUINodeItem)
   ' Each factory fetches its child from m_NodeItem only when called, so the table can be built
   ' before the field below is set.
   m_CreatorTable = New CRemoteStub.TItem() {New CRemoteStub.TItem(GetType(MIDETRA.DTM.GUI.Interface.Remoting.IGUIParameter), AddressOf CreateParameter), _
                                             New CRemoteStub.TItem(GetType(MIDETRA.DTM.GUI.Interface.Remoting.IGUISeparator), AddressOf CreateSeparator) _
                                             }
   m_NodeItem = aNodeItem
  End Sub
  ''' <summary>
  ''' Builds a new CRemoteParameter on every call, so repeated requests yield distinct stubs over
  ''' whatever the item reports as its parameter at that time.
  ''' </summary>
  Private Function CreateParameter(ByVal astrArgs() As String) As CRemoteStub
   Return New CRemoteParameter(m_NodeItem.GetParameter)
  End Function
  Private Function CreateSeparator(ByVal astrArgs() As String) As CRemoteStub
   Return New CRemoteSeparator(m_NodeItem.GetSeparator)
  End Function
  Protected Overrides ReadOnly Property CreatorTable() As CRemoteStub.TItem()
   Get
    Return m_CreatorTable
   End Get
  End Property
  ''' <summary>
  ''' Returns the wrapped item, not this stub, so callers going through DispatchInterface bypass the
  ''' forwarding members below.
  ''' </summary>
  Public Overrides ReadOnly Property DispatchInterface() As Object
   Get
    Return m_NodeItem
   End Get
  End Property
  Public ReadOnly Property GetParameter() As MIDETRA.DTM.GUI.Interface.Remoting.IGUIParameter Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUINodeItem.GetParameter
   Get
    Return m_NodeItem.GetParameter
   End Get
  End Property
  Public ReadOnly Property GetSeparator() As MIDETRA.DTM.GUI.Interface.Remoting.IGUISeparator Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUINodeItem.GetSeparator
   Get
    Return m_NodeItem.GetSeparator
   End Get
  End Property
  ''' <summary>
  ''' The access checks here and below (editable, locked, visible, executable, readable) all take a
  ''' user level and return whatever the wrapped item decides; the level is not checked or adjusted
  ''' in this class.
  ''' </summary>
  Public Function IsEditable(ByVal anUserLevel As Integer) As Boolean Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUINodeItem.IsEditable
   Return m_NodeItem.IsEditable(anUserLevel)
  End Function
  Public Function IsLocked(ByVal anUserLevel As Integer) As Boolean Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUINodeItem.IsLocked
   Return m_NodeItem.IsLocked(anUserLevel)
  End Function
  Public ReadOnly Property IsParameter() As Boolean Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUINodeItem.IsParameter
   Get
    Return m_NodeItem.IsParameter
   End Get
  End Property
  Public ReadOnly Property IsSeparator() As Boolean Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUINodeItem.IsSeparator
   Get
    Return m_NodeItem.IsSeparator
   End Get
  End Property
  Public Function IsVisible(ByVal anUserLevel As Integer) As Boolean Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUINodeItem.IsVisible
   Return m_NodeItem.IsVisible(anUserLevel)
  End Function
  Public Function IsExecutable(ByVal anUserLevel As Integer) As Boolean Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUINodeItem.IsExecutable
   Return m_NodeItem.IsExecutable(anUserLevel)
  End Function
  Public ReadOnly Property Name() As String Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUINodeItem.Name
   Get
    Return m_NodeItem.Name
   End Get
  End Property
  Public Function IsReadable(ByVal anUserLevel As Integer) As Boolean Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUINodeItem.IsReadable
   Return m_NodeItem.IsReadable(anUserLevel)
  End Function
 End Class
End Namespace
