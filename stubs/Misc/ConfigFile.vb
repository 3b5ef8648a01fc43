' Stand-in for the outside assembly MIDETRA.DTM: the XML configuration file reader.
Namespace MIDETRA.DTM

    ''' <summary>
    ''' An XML configuration file of sections that hold named entries with values.
    ''' </summary>
    Public Class CConfigFile

        Private m_Owner As Object
        Private m_Settings As System.Xml.XmlElement

        Public Sub New(ByVal aOwner As Object)
            m_Owner = aOwner
        End Sub

        ''' <summary>
        ''' Loads the configuration from the file; Settings then holds it.
        ''' </summary>
        Public Sub LoadConfiguration(ByVal aConfigFile As String)
            Throw New NotImplementedException()
        End Sub

        ''' <summary>
        ''' The loaded configuration's root element.
        ''' </summary>
        Public ReadOnly Property Settings() As System.Xml.XmlElement
            Get
                Return m_Settings
            End Get
        End Property

        ''' <summary>
        ''' The sections under aSettings; with abRecursive False only those directly under it.
        ''' </summary>
        Public Shared Function GetSections(ByVal aSettings As System.Xml.XmlElement, ByVal abRecursive As Boolean) As System.Xml.XmlElement()
            Throw New NotImplementedException()
        End Function

        ''' <summary>
        ''' The entries of a section.
        ''' </summary>
        Public Shared Function GetEntries(ByVal aSection As System.Xml.XmlElement) As System.Xml.XmlElement()
            Throw New NotImplementedException()
        End Function

        ''' <summary>
        ''' The name of a section or an entry.
        ''' </summary>
        Public Shared Function GetName(ByVal aElement As System.Xml.XmlElement) As String
            Throw New NotImplementedException()
        End Function

        ''' <summary>
        ''' The value of an entry, as text.
        ''' </summary>
        Public Shared Function GetValue(ByVal aEntry As System.Xml.XmlElement) As String
            Throw New NotImplementedException()
        End Function

    End Class

End Namespace
