' Client-side proxy for a GUI observer, bound either to a channel id or to a creating proxy. The
' observer reference stays Nothing until Attach accepts a stub implementing IGUIObserver. After
' that, each IGUIObserver member forwards to it. TryCreateFromStub swaps a stub for such a proxy
' when it can and otherwise returns the observer it was given.
Imports MIDETRA.DTM.Remoting

Imports MIDETRA.DTM.GUI.Interface.Remoting

Namespace Remoting
 <System.Runtime.InteropServices.ComVisible(False)> _
 Public Class CRemoteObserver : Inherits CRemoteProxy
  Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIObserver
  Private m_Observer As MIDETRA.DTM.GUI.Interface.Remoting.IGUIObserver
  Public Sub New(ByVal aChannelId As String)
   MyBase.New(aChannelId)
   m_Observer = Nothing
  End Sub
  Public Sub New(ByVal aCreator As CRemoteProxy)
   MyBase.New(aCreator)
   m_Observer = Nothing
  End Sub
  ''' <summary>
  ''' Rejects a stub that is not an IGUIObserver without calling the base, leaving m_Observer as it
  ''' was; the field is stored before the base Attach runs, so it is set even if the base then
  ''' returns False.
  ''' </summary>
  Protected Overrides Function Attach(ByVal aStub As CRemoteStub) As Boolean
   If Not TypeOf aStub Is MIDETRA.DTM.GUI.Interface.Remoting.IGUIObserver Then Return False
   m_Observer = CType(aStub, MIDETRA.DTM.GUI.Interface.Remoting.IGUIObserver)
   Return MyBase.Attach(aStub)
  End Function
  Public Overrides ReadOnly Property DispatchInterface() As Object
   Get
    Return m_Observer
   End Get
  End Property
  ''' <summary>
  ''' A CRemoteStub observer yields a new proxy on aChannelId only if CreateFromStub succeeds; a
  ''' plain observer, or a stub the proxy cannot adopt, is returned unchanged.
  ''' </summary>
  Public Shared Function TryCreateFromStub(ByVal aGuiObserver As MIDETRA.DTM.GUI.Interface.Remoting.IGUIObserver, ByVal aChannelId As String) As MIDETRA.DTM.GUI.Interface.Remoting.IGUIObserver
   If TypeOf aGuiObserver Is CRemoteStub Then
    Dim lObserverStub As CRemoteStub = CType(aGuiObserver, CRemoteStub)
    Dim lProxy As New CRemoteObserver(aChannelId)
    If lProxy.CreateFromStub(lObserverStub) Then Return lProxy
   End If
   Return aGuiObserver
  End Function
  Public Overrides ReadOnly Property RemoteType() As System.Type
   Get
    Return GetType(MIDETRA.DTM.GUI.Interface.Remoting.IGUIObserver)
   End Get
  End Property
  ''' <summary>
  ''' Needs a successful Attach first; while m_Observer is still Nothing, this and the other
  ''' forwarders throw a NullReferenceException.
  ''' </summary>
  Public Function GUIEvent(ByVal aEvent As MIDETRA.DTM.GUI.Interface.Remoting.IGUIObserver.GuiManEventType, Optional ByVal aEventParameter As Object = Nothing) As Boolean Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIObserver.GUIEvent
   Return m_Observer.GUIEvent(aEvent, aEventParameter)
  End Function
  Public ReadOnly Property InvokeId() As String Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIObserver.InvokeId
   Get
    Return m_Observer.InvokeId
   End Get
  End Property
  Public ReadOnly Property FunctionId() As String Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIObserver.FunctionId
   Get
    Return m_Observer.FunctionId
   End Get
  End Property
  Public Function Release() As Integer Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIObserver.Release
   Return m_Observer.Release
  End Function
 End Class
End Namespace
