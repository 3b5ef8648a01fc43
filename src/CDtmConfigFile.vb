Imports System.Xml
Imports Remoting = MIDETRA.DTM.DeviceDTM.Business.Remoting
Imports MIDETRA.DTM.Global.Tracing


''' <summary>
''' Handle configuration for the business layer
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class CDtmConfigFile
    ''' <summary>
    ''' Appended to a configuration file name that lacks it.
    ''' </summary>
    Public Const ConfigFileExtension As String = ".xml"

    ''' <summary>
    ''' Tracer object
    ''' </summary>
    Private m_Tracer As CMethodTracer

    ''' <summary>
    ''' Dictionary containing the configuration entries
    ''' </summary>
    Private m_Entries As Hashtable


    ''' <summary>
    ''' Constructor; reads the configuration file, if it is found
    ''' The search method is as follows :
    ''' 1. A config file with the same name as the configfile attribute is looked for on the user's desktop
    ''' 2. If it does not exist, the config file shall be in the given configuration file path.
    ''' </summary>
    ''' <param name="aTracer">Tracer object</param>
    ''' <param name="aConfigFilePath">Path of the configuration file</param>
    ''' <param name="aConfigFileName">Configuration file name</param>
    ''' <remarks>An XML config file contains two levels
    ''' - Sections which are identified by their name
    ''' - Entries (key / value) contained in a section
    ''' Each configuration key to find is therefore identified from the concatenation of the name of the section and the name of the entry
    ''' </remarks>
    Public Sub New(ByVal aTracer As CMethodTracer, _
                    ByVal aConfigFilePath As String, _
                    ByVal aConfigFileName As String)
        ' With a Nothing name the tracer and dictionary stay unset, so GetConfigValue cannot be
        ' used; callers must pass a name.
        If (aConfigFileName Is Nothing) Then Return

        Me.m_Tracer = aTracer
        Me.m_Entries = New Hashtable()

        ' The check ignores case: "MyDtm" becomes "MyDtm.xml", "MyDtm.XML" is kept.
        If Not aConfigFileName.ToLower().EndsWith(ConfigFileExtension) Then
            aConfigFileName = aConfigFileName & ConfigFileExtension
        End If

        'look if the configuration file is present on the desktop (developer)
        Dim configFile As String
        Dim userFolder As String = Environment.GetFolderPath(Environment.SpecialFolder.Desktop)
        configFile = System.IO.Path.Combine(userFolder, aConfigFileName)
        ' A copy on the desktop takes precedence over the one in the configuration path.
        If Not System.IO.File.Exists(configFile) Then
            'then look in the installation path
            configFile = System.IO.Path.Combine(aConfigFilePath, aConfigFileName)
        End If

        ' With no file the dictionary stays empty and every lookup returns its default.
        If System.IO.File.Exists(configFile) Then
            Me.ParseConfiguration(configFile)
        End If
    End Sub

    ''' <summary>
    ''' Parse the whole configuration and save the keys / values in the internal dictionary
    ''' </summary>
    Protected Sub ParseConfiguration(ByVal aConfigFile As String)
        Try

            Dim cfg As New CConfigFile(Nothing)
            cfg.LoadConfiguration(aConfigFile)

            ' Keys are section name, dot, entry name: section "Trace" and entry "Level" give
            ' "Trace.Level". A repeated key keeps the last value.
            For Each xmlSection As XmlElement In CConfigFile.GetSections(cfg.Settings, False)
                Dim name As String = CConfigFile.GetName(xmlSection) + "."
                For Each xmlEntry As XmlElement In CConfigFile.GetEntries(xmlSection)
                    Me.m_Entries(name + CConfigFile.GetName(xmlEntry)) = CConfigFile.GetValue(xmlEntry)
                Next
            Next

        Catch ex As Exception
            ' A parse error is traced and keeps the entries read up to that point.
            m_Tracer.ReportException(ex, Reflection.MethodBase.GetCurrentMethod)
        End Try
    End Sub

    ''' <summary>
    ''' Return a configuration value or the default value if the key does not exist in the configuration file
    ''' </summary>
    ''' <param name="aKey">Key to look for in the configuration file (logically formatted as SectionName.EntryName)</param>
    ''' <param name="aDefaultValue">Default value to use in case no corresponding configuration value is found</param>
    Public Function GetConfigValue(ByVal aKey As String, _
                                    ByVal aDefaultValue As Object) As Object
        ' The default's type drives conversion, so Nothing is rejected and returned as is.
        If (aDefaultValue Is Nothing) Then
            Me.m_Tracer.ReportMessage(Reflection.MethodBase.GetCurrentMethod, "Default value cannot be null/Nothing.", _
                                      "reading key " + aKey, ITracer.RTSeverity.Exception)
            Return aDefaultValue
        End If

        Dim result As Object = Me.m_Entries(aKey)
        If (result Is Nothing) Then
            result = aDefaultValue
        ElseIf Not result.GetType().Equals(aDefaultValue.GetType()) Then
            Try
                ' --- the default value is stronger than the value given in the configuration ---
                If aDefaultValue.GetType.IsEnum Then
                    ' Enum values are parsed from their text, for example a member name;
                    ' Enum.Parse is case-sensitive here.
                    result = [Enum].Parse(aDefaultValue.GetType(), CStr(result))
                Else

                    ' Other types use Convert.ChangeType in the invariant culture, e.g. "60"
                    ' becomes 60 for an Integer default and "2.5" becomes 2.5 for a Double.
                    result = Convert.ChangeType(result, aDefaultValue.GetType(), Globalization.CultureInfo.InvariantCulture)
                End If
            Catch ex As Exception
                Me.m_Tracer.ReportMessage(Reflection.MethodBase.GetCurrentMethod, ex.Message, _
                                           "reading key " + aKey, ITracer.RTSeverity.Exception)
                ' An unconvertible value falls back to the default, which is then cached in its
                ' place.
                result = aDefaultValue
            End Try

            'add the value with good type to the list
            Me.m_Entries(aKey) = result
        End If

        Return result
    End Function
End Class
