' Stand-in for a DTM GUI: the observer that a GUI registers with the data server; it keeps the events it gets.
Namespace GuiStandIn

    ''' <summary>
    ''' A GUI of one function call (invoke id, function id); Events holds every event in the order it came.
    ''' </summary>
    Public Class CGuiObserver
        Inherits MarshalByRefObject
        Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIObserver

        Private ReadOnly m_InvokeId As String
        Private ReadOnly m_FunctionId As String

        Public Sub New(ByVal aInvokeId As String, ByVal aFunctionId As String)
            m_InvokeId = aInvokeId
            m_FunctionId = aFunctionId
        End Sub

        Public ReadOnly Property Events As New List(Of KeyValuePair(Of MIDETRA.DTM.GUI.Interface.Remoting.IGUIObserver.GuiManEventType, Object))()

        ''' <summary>
        ''' Keeps the event; the GUI takes every event (True).
        ''' </summary>
        Public Overridable Function GUIEvent(ByVal aEvent As MIDETRA.DTM.GUI.Interface.Remoting.IGUIObserver.GuiManEventType, Optional ByVal aEventParameter As Object = Nothing) As Boolean Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIObserver.GUIEvent
            Events.Add(New KeyValuePair(Of MIDETRA.DTM.GUI.Interface.Remoting.IGUIObserver.GuiManEventType, Object)(aEvent, aEventParameter))
            Return True
        End Function

        Public ReadOnly Property InvokeId As String Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIObserver.InvokeId
            Get
                Return m_InvokeId
            End Get
        End Property

        Public ReadOnly Property FunctionId As String Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIObserver.FunctionId
            Get
                Return m_FunctionId
            End Get
        End Property

        Public Function Release() As Integer Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIObserver.Release
            Throw New NotImplementedException()
        End Function

    End Class

End Namespace
