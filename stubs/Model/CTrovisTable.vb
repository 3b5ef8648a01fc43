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

        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Copy of an existing table.
        ''' </summary>
        Public Sub New(ByVal aTable As CTrovisTable)
            MyBase.New()
            Throw New NotImplementedException()
        End Sub

        Public Function Open(ByVal aDatabase As Global.MIDETRA.DTM.Model.DataServer.CTrovisModelDatabase, ByVal astrTableName As String) As Boolean
            Throw New NotImplementedException()
        End Function

        Public Function TryOpen(ByVal aDatabase As Global.MIDETRA.DTM.Model.DataServer.CTrovisModelDatabase, ByVal astrTableName As String) As Boolean
            Throw New NotImplementedException()
        End Function

        Public Sub Close()
            Throw New NotImplementedException()
        End Sub

        Public ReadOnly Property TableName() As String
            Get
                Throw New NotImplementedException()
            End Get
        End Property

        Public ReadOnly Property RowCount() As Integer
            Get
                Throw New NotImplementedException()
            End Get
        End Property

        Public Function GetColIndex(ByVal astrColumn As String) As Integer
            Throw New NotImplementedException()
        End Function

        Public Function GetItemString(ByVal anRow As Integer, ByVal astrColumn As String) As String
            Throw New NotImplementedException()
        End Function

        Public Function GetItemString(ByVal anRow As Integer, ByVal anColumn As Integer) As String
            Throw New NotImplementedException()
        End Function

        ''' <summary>
        ''' Finds the row whose search column holds aKey and returns its reference column in
        ''' aValue; False when no row matches.
        ''' </summary>
        Public Function GetRefString(ByVal astrSearchColumn As String, ByVal astrRefColumn As String, ByVal aKey As String, ByRef aValue As String) As Boolean
            Throw New NotImplementedException()
        End Function
    End Class

    ''' <summary>
    ''' The icon list of the device description (ID and file name per row).
    ''' </summary>
    Public Class CTrovisIconTable
        Inherits CTrovisTable

        Public Function GetID(ByVal anRow As Integer) As String
            Throw New NotImplementedException()
        End Function

        Public Function GetName(ByVal anRow As Integer) As String
            Throw New NotImplementedException()
        End Function
    End Class

    ''' <summary>
    ''' A dictionary table of the device description.
    ''' </summary>
    Public Class CTrovisLanguageTable
        Inherits CTrovisTable

        ''' <summary>
        ''' True when aStr is a text reference; aKey then gets the dictionary key.
        ''' </summary>
        Public Shared Function IsTextRef(ByVal aStr As String, ByRef aKey As String) As Boolean
            Throw New NotImplementedException()
        End Function
    End Class

    ''' <summary>
    ''' The _VERSION table of the device description.
    ''' </summary>
    Public Class CTrovisVersionTable
        Inherits CTrovisTable

        Public Function GetVersionString(ByVal astrColumn As String, ByRef aValue As String) As Boolean
            Throw New NotImplementedException()
        End Function
    End Class

    ''' <summary>
    ''' The main dependency table (_MAIN): key and value per row.
    ''' </summary>
    Public Class CMainDependTable

        Public Function GetItem(ByVal astrKey As String) As String
            Throw New NotImplementedException()
        End Function

        Public Function GetAllItems(ByVal abTranslate As Boolean) As System.Collections.Hashtable
            Throw New NotImplementedException()
        End Function
    End Class

    ''' <summary>
    ''' The SDC dependency table: communication settings of the device.
    ''' </summary>
    Public Class CSDCDependTable

        Public Function GetItem(ByVal astrKey As String) As String
            Throw New NotImplementedException()
        End Function

        Public Function GetItemValue(ByVal astrKey As String, ByRef anValue As Integer) As Boolean
            Throw New NotImplementedException()
        End Function
    End Class

    ''' <summary>
    ''' The dictionaries of the device description and the language ids.
    ''' </summary>
    Public Class CDictionaryDesc

        Public Shared Function GetAvailableLanguages(ByVal astrDataModelPath As String) As String()
            Throw New NotImplementedException()
        End Function

        Public Shared Function LCIDToThreeLetterISO(ByVal anLCID As Integer) As String
            Throw New NotImplementedException()
        End Function

        Public Shared Function ThreeLetterISOToLCID(ByVal astrISO As String) As Integer
            Throw New NotImplementedException()
        End Function
    End Class

    ''' <summary>
    ''' Description of the _MAINPARAMETER block: its parameters by index.
    ''' </summary>
    Public Class CMainBlockDesc

        Public Sub New()
            MyBase.New()
        End Sub

        Public ReadOnly Property ParamCount() As Integer
            Get
                Throw New NotImplementedException()
            End Get
        End Property

        Public ReadOnly Property ParamDesc(ByVal anIndex As Integer) As CMainParameterDesc
            Get
                Throw New NotImplementedException()
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Description of one _MAINPARAMETER parameter.
    ''' </summary>
    Public Class CMainParameterDesc

        Public ReadOnly Property IDName() As String
            Get
                Throw New NotImplementedException()
            End Get
        End Property

        Public ReadOnly Property DefaultValue() As Object
            Get
                Throw New NotImplementedException()
            End Get
        End Property
    End Class

End Namespace
