' Holds the settings passed to the GUI through IGUIApplicationArea: one image Hashtable and a flag
' for showing invisible parameters. Both are fixed at construction and exposed only through
' read-only properties. ParameterImageList and ValueImageList both return the one Hashtable.
Imports System.Runtime.InteropServices

''' <summary>
''' GUI application area.
''' </summary>
<ComVisible(False)> _
Friend Class CGUIApplicationData
    Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIApplicationArea

#Region "Members"
    'MIDETRA.DTM.GUI.Interface.Remoting.IGUIApplicationArea
    Private m_ValueImageList As Hashtable = Nothing
    'MIDETRA.DTM.GUI.Interface.Remoting.IGUIApplicationArea
    Private m_bShowInvisibleParameter As Boolean = False
#End Region


#Region "Construction and Destruction"
    ''' <summary>
    ''' Constructor.
    ''' </summary>
    Public Sub New(ByVal aValueImageList As Hashtable, ByVal abShowInvisibleParameter As Boolean)
        ' Only the reference is stored, so later changes to the caller's Hashtable show through
        ' both image-list properties, and a Nothing argument is returned as Nothing.
        m_ValueImageList = aValueImageList
        m_bShowInvisibleParameter = abShowInvisibleParameter
    End Sub
#End Region

#Region "Properties"
    'MIDETRA.DTM.GUI.Interface.Remoting.IGUIApplicationArea
    Public ReadOnly Property ParameterImageList() As System.Collections.Hashtable Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIApplicationArea.ParameterImageList
        Get
            Return m_ValueImageList
        End Get
    End Property

    'MIDETRA.DTM.GUI.Interface.Remoting.IGUIApplicationArea
    Public ReadOnly Property ShowInvisibleParameter() As Boolean Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIApplicationArea.ShowInvisibleParameter
        Get
            Return m_bShowInvisibleParameter
        End Get
    End Property

    'MIDETRA.DTM.GUI.Interface.Remoting.IGUIApplicationArea
    Public ReadOnly Property ValueImageList() As System.Collections.Hashtable Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIApplicationArea.ValueImageList
        Get
            ' Same field as ParameterImageList; there is no separate value image table.
            Return m_ValueImageList
        End Get
    End Property
#End Region

End Class
