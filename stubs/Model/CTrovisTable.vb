' Stand-in for the outside assembly MIDETRA.DTM.Model.DataModel: the tables of the device description (icon, language, version and dependency tables).
Namespace MIDETRA.DTM.Model.DataModel

    ''' <summary>
    ''' A table of the device description, opened by name from the model database. Rows are
    ''' addressed by index, columns by name or index.
    ''' </summary>
    Public Class CTrovisTable

        ''' <summary>
        ''' Event log the table reports to.
        ''' </summary>
        Protected m_EventLog As Global.ICS.Libraries.EventLog.IEventLog

        Private m_strTableName As String = String.Empty
        Private m_Columns As New System.Collections.Generic.List(Of String)
        Private m_Rows As New System.Collections.Generic.List(Of String())

        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Copy of an existing table.
        ''' </summary>
        Public Sub New(ByVal aTable As CTrovisTable)
            MyBase.New()
            m_EventLog = aTable.m_EventLog
            m_strTableName = aTable.m_strTableName
            m_Columns = New System.Collections.Generic.List(Of String)(aTable.m_Columns)
            m_Rows = New System.Collections.Generic.List(Of String())(aTable.m_Rows)
        End Sub

        ''' <summary>
        ''' Like TryOpen; a missing table is also reported to the event log.
        ''' </summary>
        Public Function Open(ByVal aDatabase As Global.MIDETRA.DTM.Model.DataServer.CTrovisModelDatabase, ByVal astrTableName As String) As Boolean
            If TryOpen(aDatabase, astrTableName) Then Return True
            Global.ICS.Libraries.EventLog.CTraceLog.TraceErrorCC(aDatabase.EventLog, "Table '{0}' not found in the device description.", astrTableName)
            Return False
        End Function

        ''' <summary>
        ''' Reads the description's Table element of that name: the columns named in its Columns
        ''' attribute (comma-separated), one row per Row element, a cell being the Row's
        ''' attribute of the column's name ("" when absent). False when there is no such table.
        ''' </summary>
        Public Function TryOpen(ByVal aDatabase As Global.MIDETRA.DTM.Model.DataServer.CTrovisModelDatabase, ByVal astrTableName As String) As Boolean
            Dim lTable As System.Xml.XmlElement = aDatabase.FindTable(astrTableName)
            If lTable Is Nothing Then Return False
            m_EventLog = aDatabase.EventLog
            m_strTableName = astrTableName
            m_Columns.Clear()
            m_Rows.Clear()
            For Each lstrColumn As String In lTable.GetAttribute("Columns").Split(","c)
                m_Columns.Add(lstrColumn.Trim())
            Next
            For Each lRow As System.Xml.XmlElement In lTable.SelectNodes("Row")
                Dim lCells(m_Columns.Count - 1) As String
                For lCol As Integer = 0 To m_Columns.Count - 1
                    lCells(lCol) = lRow.GetAttribute(m_Columns(lCol))
                Next
                m_Rows.Add(lCells)
            Next
            Return True
        End Function

        ''' <summary>
        ''' Drops the rows; the table is empty afterwards.
        ''' </summary>
        Public Sub Close()
            m_Rows.Clear()
        End Sub

        Public ReadOnly Property TableName() As String
            Get
                Return m_strTableName
            End Get
        End Property

        Public ReadOnly Property RowCount() As Integer
            Get
                Return m_Rows.Count
            End Get
        End Property

        ''' <summary>
        ''' Index of the column, -1 when the table has no such column.
        ''' </summary>
        Public Function GetColIndex(ByVal astrColumn As String) As Integer
            Return m_Columns.IndexOf(astrColumn)
        End Function

        ''' <summary>
        ''' "" for an unknown column.
        ''' </summary>
        Public Function GetItemString(ByVal anRow As Integer, ByVal astrColumn As String) As String
            Dim lCol As Integer = GetColIndex(astrColumn)
            If lCol < 0 Then Return String.Empty
            Return GetItemString(anRow, lCol)
        End Function

        Public Function GetItemString(ByVal anRow As Integer, ByVal anColumn As Integer) As String
            Return m_Rows(anRow)(anColumn)
        End Function

        ''' <summary>
        ''' Finds the row whose search column holds aKey and returns its reference column in
        ''' aValue; False when no row matches.
        ''' </summary>
        Public Function GetRefString(ByVal astrSearchColumn As String, ByVal astrRefColumn As String, ByVal aKey As String, ByRef aValue As String) As Boolean
            Dim lSearch As Integer = GetColIndex(astrSearchColumn)
            If lSearch < 0 OrElse GetColIndex(astrRefColumn) < 0 Then Return False
            For lRow As Integer = 0 To RowCount - 1
                If GetItemString(lRow, lSearch) = aKey Then
                    aValue = GetItemString(lRow, astrRefColumn)
                    Return True
                End If
            Next
            Return False
        End Function
    End Class

    ''' <summary>
    ''' The icon list of the device description (ID and file name per row).
    ''' </summary>
    Public Class CTrovisIconTable
        Inherits CTrovisTable

        Public Function GetID(ByVal anRow As Integer) As String
            Return GetItemString(anRow, "ID")
        End Function

        Public Function GetName(ByVal anRow As Integer) As String
            Return GetItemString(anRow, "Name")
        End Function
    End Class

    ''' <summary>
    ''' A dictionary table of the device description.
    ''' </summary>
    Public Class CTrovisLanguageTable
        Inherits CTrovisTable

        ''' <summary>
        ''' True when aStr is a text reference, "@" followed by the dictionary key (e.g.
        ''' "@Dtm.Name"); aKey then gets the key.
        ''' </summary>
        Public Shared Function IsTextRef(ByVal aStr As String, ByRef aKey As String) As Boolean
            If aStr Is Nothing OrElse aStr.Length < 2 OrElse aStr(0) <> "@"c Then Return False
            aKey = aStr.Substring(1)
            Return True
        End Function
    End Class

    ''' <summary>
    ''' The _VERSION table of the device description.
    ''' </summary>
    Public Class CTrovisVersionTable
        Inherits CTrovisTable

        ''' <summary>
        ''' The row of the model base's device version.
        ''' </summary>
        Friend m_nVersionRow As Integer

        ''' <summary>
        ''' The column of the version's row; False for an unknown column.
        ''' </summary>
        Public Function GetVersionString(ByVal astrColumn As String, ByRef aValue As String) As Boolean
            If GetColIndex(astrColumn) < 0 OrElse m_nVersionRow >= RowCount Then Return False
            aValue = GetItemString(m_nVersionRow, astrColumn)
            Return True
        End Function
    End Class

    ''' <summary>
    ''' The main dependency table (_MAIN): key and value per row.
    ''' </summary>
    Public Class CMainDependTable
        Inherits CTrovisTable

        Private ReadOnly m_Mirror As Global.MIDETRA.DTM.Model.DataServer.CMirror

        Friend Sub New(ByVal aMirror As Global.MIDETRA.DTM.Model.DataServer.CMirror)
            m_Mirror = aMirror
        End Sub

        ''' <summary>
        ''' The Name of the row whose Type is the key, a text reference translated; "" when none.
        ''' </summary>
        Public Function GetItem(ByVal astrKey As String) As String
            Dim lstrValue As String = String.Empty
            GetRefString("Type", "Name", astrKey, lstrValue)
            Return m_Mirror.Translate(lstrValue)
        End Function

        ''' <summary>
        ''' Type to Name of every row, text references translated when abTranslate is set.
        ''' </summary>
        Public Function GetAllItems(ByVal abTranslate As Boolean) As System.Collections.Hashtable
            Dim lItems As New System.Collections.Hashtable
            For lRow As Integer = 0 To RowCount - 1
                Dim lstrValue As String = GetItemString(lRow, "Name")
                If abTranslate Then lstrValue = m_Mirror.Translate(lstrValue)
                lItems(GetItemString(lRow, "Type")) = lstrValue
            Next
            Return lItems
        End Function
    End Class

    ''' <summary>
    ''' The SDC dependency table: communication settings of the device.
    ''' </summary>
    Public Class CSDCDependTable
        Inherits CTrovisTable

        ''' <summary>
        ''' The Name of the row whose Type is the key; "" when none.
        ''' </summary>
        Public Function GetItem(ByVal astrKey As String) As String
            Dim lstrValue As String = String.Empty
            GetRefString("Type", "Name", astrKey, lstrValue)
            Return lstrValue
        End Function

        ''' <summary>
        ''' The key's Name as a number; False (anValue unchanged) when there is none.
        ''' </summary>
        Public Function GetItemValue(ByVal astrKey As String, ByRef anValue As Integer) As Boolean
            Dim lnValue As Integer
            If Not Integer.TryParse(GetItem(astrKey), lnValue) Then Return False
            anValue = lnValue
            Return True
        End Function
    End Class

    ''' <summary>
    ''' The dictionaries of the device description and the language ids.
    ''' </summary>
    Public Class CDictionaryDesc

        ''' <summary>
        ''' The languages (three-letter codes) of the dictionaries in the description file;
        ''' Nothing when the file cannot be read.
        ''' </summary>
        Public Shared Function GetAvailableLanguages(ByVal astrDataModelPath As String) As String()
            Dim lDocument As New System.Xml.XmlDocument
            Try
                lDocument.Load(astrDataModelPath)
            Catch ex As Exception
                Return Nothing
            End Try
            Dim lLanguages As New System.Collections.Generic.List(Of String)
            For Each lDictionary As System.Xml.XmlElement In lDocument.SelectNodes("/DataModel/Dictionary")
                lLanguages.Add(lDictionary.GetAttribute("Language"))
            Next
            Return lLanguages.ToArray()
        End Function

        ''' <summary>
        ''' The ISO 639-2 code in capitals of the LCID's language (1033 gives "ENG", 1031
        ''' "DEU"); an LCID that names no language (e.g. -1 or 0) gives the default "ENG".
        ''' </summary>
        Public Shared Function LCIDToThreeLetterISO(ByVal anLCID As Integer) As String
            If anLCID > 0 AndAlso anLCID <> System.Globalization.CultureInfo.InvariantCulture.LCID Then
                Try
                    Return System.Globalization.CultureInfo.GetCultureInfo(anLCID).ThreeLetterISOLanguageName.ToUpperInvariant()
                Catch ex As ArgumentException
                End Try
            End If
            Return "ENG"
        End Function

        ''' <summary>
        ''' The LCID of the language's main specific culture ("ENG" gives 1033, "DEU" 1031); -1
        ''' for an unknown code.
        ''' </summary>
        Public Shared Function ThreeLetterISOToLCID(ByVal astrISO As String) As Integer
            For Each lCulture As System.Globalization.CultureInfo In System.Globalization.CultureInfo.GetCultures(System.Globalization.CultureTypes.NeutralCultures)
                If lCulture.Name <> "" AndAlso String.Equals(lCulture.ThreeLetterISOLanguageName, astrISO, StringComparison.OrdinalIgnoreCase) Then
                    Return System.Globalization.CultureInfo.CreateSpecificCulture(lCulture.Name).LCID
                End If
            Next
            Return -1
        End Function
    End Class

    ''' <summary>
    ''' Description of the _MAINPARAMETER block: its parameters by index (named "0", "1", ... in
    ''' that order). The model library describes the block once for all DTMs; the stand-in reads
    ''' it from the _MAINPARAMETER block of the device description opened last (CTrovisModelBase).
    ''' </summary>
    Public Class CMainBlockDesc

        Friend Shared s_Block As System.Xml.XmlElement
        Private ReadOnly m_Params As New System.Collections.Generic.List(Of CMainParameterDesc)

        Public Sub New()
            MyBase.New()
            If s_Block Is Nothing Then Return
            For Each lDesc As System.Xml.XmlElement In s_Block.SelectNodes("Parameter")
                m_Params.Add(New CMainParameterDesc(lDesc))
            Next
        End Sub

        Public ReadOnly Property ParamCount() As Integer
            Get
                Return m_Params.Count
            End Get
        End Property

        Public ReadOnly Property ParamDesc(ByVal anIndex As Integer) As CMainParameterDesc
            Get
                Return m_Params(anIndex)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Description of one _MAINPARAMETER parameter: IDName is its name in the DTM 1.1 table
    ''' _MAINPARAMTABLE; the default is converted to its Type.
    ''' </summary>
    Public Class CMainParameterDesc

        Private ReadOnly m_Desc As System.Xml.XmlElement

        Friend Sub New(ByVal aDesc As System.Xml.XmlElement)
            m_Desc = aDesc
        End Sub

        Public ReadOnly Property IDName() As String
            Get
                Return m_Desc.GetAttribute("IDName")
            End Get
        End Property

        Public ReadOnly Property DefaultValue() As Object
            Get
                Dim lValue As Object = Nothing
                Dim lType As System.TypeCode = CType([Enum].Parse(GetType(System.TypeCode), m_Desc.GetAttribute("Type")), System.TypeCode)
                Global.ICS.Libraries.Core.CVariantValue.Parse(m_Desc.GetAttribute("Default"), lType).GetValue(lValue)
                Return lValue
            End Get
        End Property
    End Class

End Namespace
