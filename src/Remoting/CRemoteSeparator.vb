' Stub-side wrapper for a GUI separator: each IGUISeparator member forwards to the wrapped
' separator, and DispatchInterface returns that separator itself. Unlike the node-item and
' external-control stubs, it declares no creator table of its own.
Imports MIDETRA.DTM.Remoting
Imports MIDETRA.DTM.GUI.Interface.Remoting
Namespace Remoting
    <System.Runtime.InteropServices.ComVisible(False)> _
    Public Class CRemoteSeparator
        Inherits CRemoteStub
        Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUISeparator

        Private m_Separator As MIDETRA.DTM.GUI.Interface.Remoting.IGUISeparator
        ''' <summary>
        ''' The separator is stored as given without a check, so a Nothing argument only shows up
        ''' when a forwarding member is first used.
        ''' </summary>
        Public Sub New(ByVal aSeparator As MIDETRA.DTM.GUI.Interface.Remoting.IGUISeparator)
            m_Separator = aSeparator
        End Sub
        Public Overrides ReadOnly Property DispatchInterface() As Object
            Get
                Return m_Separator
            End Get
        End Property
        Public ReadOnly Property Help() As String Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUISeparator.Help
            Get
                Return m_Separator.Help
            End Get
        End Property
        Public ReadOnly Property Label() As String Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUISeparator.Label
            Get
                Return m_Separator.Label
            End Get
        End Property
        ''' <summary>
        ''' The navigation node is passed straight through, so the label can differ per node as the
        ''' wrapped separator decides; ToolTipText below works the same way.
        ''' </summary>
        Public ReadOnly Property UiLabel(ByVal aNode As MIDETRA.DTM.GUI.Interface.Remoting.IGUINavigationNode) As String Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUISeparator.UiLabel
            Get
                Return m_Separator.UiLabel(aNode)
            End Get
        End Property
        Public ReadOnly Property Name() As String Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUISeparator.Name
            Get
                Return m_Separator.Name
            End Get
        End Property
        Public ReadOnly Property ToolTipText(ByVal aNode As MIDETRA.DTM.GUI.Interface.Remoting.IGUINavigationNode) As String Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUISeparator.ToolTipText
            Get
                Return m_Separator.ToolTipText(aNode)
            End Get
        End Property
    End Class
End Namespace
