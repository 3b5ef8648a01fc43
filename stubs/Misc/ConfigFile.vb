' Stand-in for the outside assembly MIDETRA.DTM: the XML configuration file reader.
Namespace MIDETRA.DTM

    ''' <summary>
    ''' An XML configuration file of sections that hold named entries with values:
    ''' &lt;Configuration&gt; &lt;Section Name="Trace"&gt; &lt;Entry Name="Level"&gt;Debug&lt;/Entry&gt; &lt;/Section&gt; &lt;/Configuration&gt;.
    ''' Sections may hold sections. The root element's name is free.
    ''' </summary>
    Public Class CConfigFile

        Private Const SectionTag As String = "Section"
        Private Const EntryTag As String = "Entry"
        Private Const NameAttribute As String = "Name"

        Private m_Owner As Object
        Private m_Settings As System.Xml.XmlElement

        Public Sub New(ByVal aOwner As Object)
            m_Owner = aOwner
        End Sub

        ''' <summary>
        ''' Loads the configuration from the file; Settings then holds it.
        ''' </summary>
        Public Sub LoadConfiguration(ByVal aConfigFile As String)
            Dim doc As New System.Xml.XmlDocument()
            doc.Load(aConfigFile)
            m_Settings = doc.DocumentElement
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
        ''' The sections under aSettings in document order; with abRecursive False only those
        ''' directly under it.
        ''' </summary>
        Public Shared Function GetSections(ByVal aSettings As System.Xml.XmlElement, ByVal abRecursive As Boolean) As System.Xml.XmlElement()
            Dim result As New System.Collections.Generic.List(Of System.Xml.XmlElement)
            For Each section As System.Xml.XmlElement In ChildElements(aSettings, SectionTag)
                result.Add(section)
                If abRecursive Then result.AddRange(GetSections(section, True))
            Next
            Return result.ToArray()
        End Function

        ''' <summary>
        ''' The entries of a section.
        ''' </summary>
        Public Shared Function GetEntries(ByVal aSection As System.Xml.XmlElement) As System.Xml.XmlElement()
            Return ChildElements(aSection, EntryTag).ToArray()
        End Function

        ''' <summary>
        ''' The name of a section or an entry: its Name attribute.
        ''' </summary>
        Public Shared Function GetName(ByVal aElement As System.Xml.XmlElement) As String
            Return aElement.GetAttribute(NameAttribute)
        End Function

        ''' <summary>
        ''' The value of an entry, as text: its content without surrounding white space.
        ''' </summary>
        Public Shared Function GetValue(ByVal aEntry As System.Xml.XmlElement) As String
            Return aEntry.InnerText.Trim()
        End Function

        Private Shared Function ChildElements(ByVal aParent As System.Xml.XmlElement, ByVal aTag As String) As System.Collections.Generic.List(Of System.Xml.XmlElement)
            Dim result As New System.Collections.Generic.List(Of System.Xml.XmlElement)
            For Each node As System.Xml.XmlNode In aParent.ChildNodes
                If node.NodeType = System.Xml.XmlNodeType.Element AndAlso node.Name = aTag Then result.Add(CType(node, System.Xml.XmlElement))
            Next
            Return result
        End Function

    End Class

End Namespace
