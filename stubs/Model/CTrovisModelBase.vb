' Stand-in for the outside assembly MIDETRA.DTM.Model.DataServer: the model base read from the device description, and its database.
Namespace MIDETRA.DTM.Model.DataServer

    ''' <summary>
    ''' Device version, manufacturer and device type the model base is built for.
    ''' </summary>
    Public Class CVersionDesc

        Private m_DeviceVersion As String
        Private m_ManufacturerId As String
        Private m_DeviceTypeId As String
        Private m_SubDeviceType As String

        Public Sub New(ByVal astrDeviceVersion As String, ByVal astrManufacturerId As String, ByVal astrDeviceTypeId As String, ByVal astrSubDeviceType As String)
            MyBase.New()
            m_DeviceVersion = astrDeviceVersion
            m_ManufacturerId = astrManufacturerId
            m_DeviceTypeId = astrDeviceTypeId
            m_SubDeviceType = astrSubDeviceType
        End Sub

        ''' <summary>
        ''' True when the row of the _VERSION table describes this version.
        ''' </summary>
        Friend Function Matches(ByVal aTable As Global.MIDETRA.DTM.Model.DataModel.CTrovisTable, ByVal anRow As Integer) As Boolean
            Return aTable.GetItemString(anRow, "DeviceVersion") = (m_DeviceVersion & "") AndAlso _
                   aTable.GetItemString(anRow, "ManufacturerId") = (m_ManufacturerId & "") AndAlso _
                   aTable.GetItemString(anRow, "DeviceTypeId") = (m_DeviceTypeId & "") AndAlso _
                   aTable.GetItemString(anRow, "SubDeviceType") = (m_SubDeviceType & "")
        End Function
    End Class

    ''' <summary>
    ''' A model base: the opened device description.
    ''' </summary>
    Public Class CModelBase
        Inherits Global.ICS.Libraries.ProcessModel.CProcessModelBase

        Friend m_Database As CTrovisModelDatabase
        Friend m_Dictionary As Global.ICS.Libraries.Core.CLanguageTable

        Public Sub New()
            MyBase.New()
        End Sub

        Public ReadOnly Property IsOpen() As Boolean
            Get
                Return m_Database IsNot Nothing
            End Get
        End Property

        Public ReadOnly Property ModelDatabase() As CTrovisModelDatabase
            Get
                Return m_Database
            End Get
        End Property
    End Class

    ''' <summary>
    ''' The model base of a device description file (DTMDataModel.xml) for one device version and
    ''' language. A missing or unreadable file leaves it closed (IsOpen False) and is reported to
    ''' the event log. The dictionary is the one of the language, else the default language's.
    ''' </summary>
    Public Class CTrovisModelBase
        Inherits CModelBase

        ''' <summary>
        ''' The database creators a protocol plug-in adds to the model base.
        ''' </summary>
        Public Class TCreators
        End Class

        Public Sub New(ByVal astrRootPath As String, ByVal astrRelDataModelPath As String, ByVal aVersion As CVersionDesc, ByVal anLCID As Integer, ByVal aEventLog As Global.ICS.Libraries.EventLog.IEventLog, ByVal aCreators As TCreators)
            MyBase.New()
            Dim lstrPath As String = System.IO.Path.Combine(astrRootPath & "", astrRelDataModelPath & "")
            Dim lDocument As New System.Xml.XmlDocument
            Try
                lDocument.Load(lstrPath)
            Catch ex As Exception
                Global.ICS.Libraries.EventLog.CTraceLog.TraceErrorCC(aEventLog, "Device description '{0}' cannot be read: {1}", lstrPath, ex.Message)
                Return
            End Try
            m_Database = New CTrovisModelDatabase(lDocument, aVersion, aEventLog)
            Global.MIDETRA.DTM.Model.DataModel.CMainBlockDesc.s_Block = CType(lDocument.SelectSingleNode("/DataModel/Blocks/Block[@Name='_MAINPARAMETER']"), System.Xml.XmlElement)
            m_Dictionary = m_Database.CreateSpecificDictionary(Global.MIDETRA.DTM.Model.DataModel.CDictionaryDesc.LCIDToThreeLetterISO(anLCID))
            If m_Dictionary Is Nothing Then
                m_Dictionary = m_Database.CreateSpecificDictionary(Global.MIDETRA.DTM.Model.DataModel.CDictionaryDesc.LCIDToThreeLetterISO(-1))
            End If
            If m_Dictionary Is Nothing Then m_Dictionary = New Global.ICS.Libraries.Core.CLanguageTable
        End Sub
    End Class

    ''' <summary>
    ''' The database of a model base: its tables and dictionaries, read from the description's
    ''' Tables and Dictionary elements.
    ''' </summary>
    Public Class CTrovisModelDatabase
        Implements Global.MIDETRA.DTM.Model.DataModel.IDatabaseProvider

        Friend ReadOnly Document As System.Xml.XmlDocument
        Friend ReadOnly Version As CVersionDesc
        Friend ReadOnly EventLog As Global.ICS.Libraries.EventLog.IEventLog

        Friend Sub New(ByVal aDocument As System.Xml.XmlDocument, ByVal aVersion As CVersionDesc, ByVal aEventLog As Global.ICS.Libraries.EventLog.IEventLog)
            Document = aDocument
            Version = aVersion
            EventLog = aEventLog
        End Sub

        ''' <summary>
        ''' The Table element of that name, Nothing when the description has none.
        ''' </summary>
        Friend Function FindTable(ByVal astrTableName As String) As System.Xml.XmlElement
            For Each lTable As System.Xml.XmlElement In Document.SelectNodes("/DataModel/Tables/Table")
                If lTable.GetAttribute("Name") = astrTableName Then Return lTable
            Next
            Return Nothing
        End Function

        Public ReadOnly Property Database() As Global.MIDETRA.DTM.Model.DataModel.IDatabaseProvider
            Get
                Return Me
            End Get
        End Property

        ''' <summary>
        ''' The _VERSION table positioned on the row of the model base's version; without a
        ''' version the first row. Nothing when no row matches.
        ''' </summary>
        Private Function GetThisVersionTable() As Global.MIDETRA.DTM.Model.DataModel.CTrovisVersionTable Implements Global.MIDETRA.DTM.Model.DataModel.IDatabaseProvider.GetThisVersionTable
            Dim lTable As New Global.MIDETRA.DTM.Model.DataModel.CTrovisVersionTable
            If Not lTable.TryOpen(Me, "_VERSION") Then Return Nothing
            For lRow As Integer = 0 To lTable.RowCount - 1
                If Version Is Nothing OrElse Version.Matches(lTable, lRow) Then
                    lTable.m_nVersionRow = lRow
                    Return lTable
                End If
            Next
            Return Nothing
        End Function

        Public Function GetCommonTable(ByVal astrTableName As String) As Global.MIDETRA.DTM.Model.DataModel.CTrovisTable
            Dim lTable As New Global.MIDETRA.DTM.Model.DataModel.CTrovisTable
            If lTable.TryOpen(Me, astrTableName) Then Return lTable
            Return Nothing
        End Function

        ''' <summary>
        ''' The dictionary of the language (three-letter code, e.g. "ENG"); Nothing when the
        ''' description has none for it. Text elements with the same key form a multi-text key.
        ''' </summary>
        Public Function CreateSpecificDictionary(ByVal astrThreeLetterISO As String) As Global.ICS.Libraries.Core.CLanguageTable
            For Each lDictionary As System.Xml.XmlElement In Document.SelectNodes("/DataModel/Dictionary")
                If String.Equals(lDictionary.GetAttribute("Language"), astrThreeLetterISO, StringComparison.OrdinalIgnoreCase) Then
                    Dim lTable As New Global.ICS.Libraries.Core.CLanguageTable
                    For Each lText As System.Xml.XmlElement In lDictionary.SelectNodes("Text")
                        lTable.AddText(lText.GetAttribute("Key"), lText.InnerText)
                    Next
                    Return lTable
                End If
            Next
            Return Nothing
        End Function
    End Class

End Namespace
