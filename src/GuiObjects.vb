#Region " Imports "

Imports MIDETRA.DTM.GUI.Interface.Remoting
Imports MIDETRA.DTM.FDT.Runtime
Imports MIDETRA.DTM.Model.DataModel
Imports MIDETRA.DTM.Model.CommunicationModel
Imports ICS.Libraries.EventLog

#End Region

#Region " CDtmSeparator "

''' <summary>
''' The DtmSeparator is used to visualize
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> Public Class CDtmSeparator
    Inherits CSeparator
    Implements IGUISeparator

#Region " Construction "

    Public Sub New(ByVal astrName As String, ByVal aGlobalData As IMirrorGlobalData)
        MyBase.New(astrName, aGlobalData)
    End Sub

    ''' <summary>
    ''' Used only by Clone, so that copies stay CDtmSeparator and keep the IGUISeparator
    ''' implementation.
    ''' </summary>
    Protected Sub New(ByVal aSeparator As CDtmSeparator, _
                      ByVal aProvider As ICS.Libraries.Core.ICloneProvider)

        MyBase.New(aSeparator, aProvider)
    End Sub

#End Region

#Region " Clone "

    ''' <summary>
    ''' Returns the derived type so a cloned separator can still be used through IGUISeparator.
    ''' </summary>
    Public Overrides Function Clone(ByVal aProvider As ICS.Libraries.Core.ICloneProvider) As CSeparator
        Return New CDtmSeparator(Me, aProvider)
    End Function

#End Region

#Region " IGUISeparator "

    ''' <summary>
    ''' The help text of the separator
    ''' </summary>
    ''' <returns>empty for moment</returns>
    Private ReadOnly Property Help() As String Implements IGUISeparator.Help
        Get
            ' No help text is provided, so callers always get an empty string and never
            ' Nothing.
            Return String.Empty
        End Get
    End Property

    ''' <summary>
    ''' This property is used to access the translated
    ''' text of the separators
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private ReadOnly Property GUISeparator_Label() As String Implements IGUISeparator.Label
        Get
            Return MyBase.Label
        End Get
    End Property

    ''' <summary>
    ''' This property is used to access the formatted label
    ''' of the separator for the given node
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private ReadOnly Property GUISeparator_UiLabel( _
        ByVal aNode As IGUINavigationNode) As String _
        Implements IGUISeparator.UiLabel
        Get
            ' Me.Item resolves to the inherited Item, not to this private implementation,
            ' which is reachable only through the interface.
            Return m_GlobalData.LabelFormatter.BuildLabel(MyBase.Label, Me.Item(aNode))
        End Get
    End Property

    ''' <summary>
    ''' Read the name of the separator
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private ReadOnly Property GUISeparator_Name() As String Implements IGUISeparator.Name
        Get
            Return MyBase.Name
        End Get
    End Property

    ''' <summary>
    ''' Returns the tool tip text for this separator node.
    ''' </summary>
    ''' <param name="aNode">caller can set here the navigator node</param>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private ReadOnly Property GUISeparator_ToolTipText( _
        ByVal aNode As IGUINavigationNode) As String _
        Implements IGUISeparator.ToolTipText

        Get
            ' A missing node yields an empty tool tip instead of a null reference failure.
            If aNode Is Nothing Then Return String.Empty
            Return aNode.SeparatorToolTipText(MyBase.Name)
        End Get
    End Property

#End Region

End Class

#End Region

#Region " CDtmTable "

''' <summary>
''' This extended class is used to add DTM specific functionalities
''' for easy access.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> Public Class CDtmTable
    Inherits CTrovisTable

    ' public constructors
#Region " Construction "

    ''' <summary>
    ''' Create an empty table without a caption
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Copy an existing table into this new table
    ''' of specific type.
    ''' </summary>
    ''' <param name="aTable">table to be copied</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal aTable As CTrovisTable)
        MyBase.New(aTable)
    End Sub

#End Region

#Region " Helper functions for entries and table structure handling "

    ''' <summary>
    ''' Default column names. "Key" is searched by GetEntryByKey, and with "Entry" it forms the
    ''' pairs returned by the parameterless GetEntries.
    ''' </summary>
    Const KEY As String = "Key"
    Const ENTRY As String = "Entry"

    ''' <summary>
    ''' Adds one pair and never throws to the caller. A duplicate key keeps the first value and
    ''' is only traced, so a table with repeated keys still loads.
    ''' </summary>
    Private Sub AddPair(ByVal aHashTable As Hashtable, ByVal aKey As String, ByVal aValue As String)
        Try
            aHashTable.Add(aKey, aValue)
        Catch e As ArgumentException
            CTraceLog.TraceErrorCC(m_EventLog, "Double defined key '{0}' in table {1}.", aKey, TableName)
        Catch ex As Exception
            CTraceLog.TraceErrorExceptionCC(m_EventLog, ex)
        End Try
    End Sub

    Public Function GetEntryByKey(ByVal aKey As String, ByVal aRefColumn As String) As String
        ' Starts empty, so the result is an empty string unless GetRefString assigns a value.
        Dim strValue As String = String.Empty
        GetRefString(KEY, aRefColumn, aKey, strValue)
        Return strValue
    End Function

    Public Function GetEntryByKeyAndColumn( _
        ByVal aKey As String, _
        ByVal aSearchColumn As String, _
        ByVal aRefColumn As String) As String

        Dim strValue As String = String.Empty
        GetRefString(aSearchColumn, aRefColumn, aKey, strValue)
        Return strValue
    End Function

    ' GetEntries, returns a table with the following structure:
    ' Key -> Entry
    Public Function GetEntries() As Hashtable
        Return GetEntries(KEY, ENTRY)
    End Function

    ''' <summary>
    ''' Looks each key up in the "Key" column. A Nothing key array gives an empty table, and a
    ''' Nothing value column falls back to "Entry". A key named twice in the array is traced and
    ''' keeps its first result.
    ''' </summary>
    Public Function GetEntries( _
                ByVal aKeys() As String, _
                ByVal aValueColumn As String) As Hashtable

        Dim oTable As New Hashtable

        If aValueColumn Is Nothing Then aValueColumn = ENTRY

        If Not aKeys Is Nothing Then
            Dim i As Integer
            Dim strKey As String
            For i = 0 To aKeys.Length - 1
                strKey = aKeys(i)
                AddPair(oTable, strKey, GetEntryByKey(strKey, aValueColumn))
            Next
        End If

        Return oTable
    End Function

    ''' <summary>
    ''' Returns an empty table if either column name is unknown, and skips rows with an empty
    ''' key. Example: rows (A,1), (,2), (B,3), (A,4) give {A:1, B:3}, with the second A traced
    ''' as a duplicate.
    ''' </summary>
    Public Function GetEntries( _
                ByVal aKeyColumn As String, _
                ByVal aValueColumn As String) As Hashtable

        Dim oTable As New Hashtable

        Dim nKeyCol As Integer = GetColIndex(aKeyColumn)
        Dim nEntryCol As Integer = GetColIndex(aValueColumn)

        If (nKeyCol >= 0 AndAlso nEntryCol >= 0) Then
            Dim nRow As Integer
            Dim strKey As String
            For nRow = 0 To RowCount - 1
                strKey = GetItemString(nRow, nKeyCol)
                If strKey <> String.Empty Then
                    AddPair(oTable, strKey, GetItemString(nRow, nEntryCol))
                End If
            Next
        End If

        Return oTable
    End Function

    Public Function GetTypeNameEntries() As Hashtable
        ' Pairs the "Type" column with the "Name" column, using the same rules as GetEntries.
        Return GetEntries("Type", "Name")
    End Function

#End Region

End Class

#End Region

#Region " CDtmEventTracer "

''' <summary>
''' Trace event Tracer that writes the messages and warnings
''' to an different kind of tracer.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> Public Class CDtmEventTracer
    Inherits CEventTracer

#Region " Declarations "

    Private Const TraceMessageSource As String = "Datamodel"
    Private m_Tracer As MIDETRA.DTM.Global.Tracing.ITracer = Nothing

#End Region

#Region " Constructor "

    ''' <summary>
    ''' Do not use!
    ''' </summary>
    ''' <remarks></remarks>
    Protected Sub New()
        ' Leaves the tracer unset, so every reported message is dropped.
        MyBase.New()
    End Sub

    Public Sub New(ByVal aTracer As MIDETRA.DTM.Global.Tracing.ITracer)
        MyBase.New()
        m_Tracer = aTracer
    End Sub

#End Region

#Region " IEventLog Members "

#Region " Report "

    ''' <summary>
    ''' Forwards data-model events to the tracer under the source "Datamodel". Without a tracer
    ''' nothing is reported, and level 0 messages are always dropped.
    ''' </summary>
    Protected Overrides Sub IEventLog_Report(ByVal aEventMsg As ICS.Libraries.EventLog.CEventMessage)

        Dim nEventMsgLevel As ICS.Libraries.EventLog.EventLogLevel = aEventMsg.Level

        If Not m_Tracer Is Nothing Then

            ' Exclude HW messages, event log level = 0
            If nEventMsgLevel = 0 Then
                Exit Sub
            End If

            ' Convert the message level into an error level
            Dim Severity As MIDETRA.DTM.Global.Tracing.ITracer.RTSeverity = MIDETRA.DTM.Global.Tracing.ITracer.RTSeverity.FunctionalTrace
            ' Levels not listed here keep the FunctionalTrace default, so a new level is
            ' traced rather than lost.
            Select Case nEventMsgLevel
                Case ICS.Libraries.EventLog.EventLogLevel.Status
                    Severity = MIDETRA.DTM.Global.Tracing.ITracer.RTSeverity.ActionStatus
                Case ICS.Libraries.EventLog.EventLogLevel.Warning, ICS.Libraries.EventLog.EventLogLevel.DebugWarning
                    Severity = MIDETRA.DTM.Global.Tracing.ITracer.RTSeverity.Warning
                Case ICS.Libraries.EventLog.EventLogLevel.TransError
                    Severity = MIDETRA.DTM.Global.Tracing.ITracer.RTSeverity.Error
                Case ICS.Libraries.EventLog.EventLogLevel.Std
                    Severity = MIDETRA.DTM.Global.Tracing.ITracer.RTSeverity.FunctionalTrace
                Case ICS.Libraries.EventLog.EventLogLevel.Internal, ICS.Libraries.EventLog.EventLogLevel.InternalError
                    Severity = MIDETRA.DTM.Global.Tracing.ITracer.RTSeverity.FaultError
            End Select


            ' Trace the message 
            m_Tracer.TraceMessage(aEventMsg.Text, Severity, TraceMessageSource)

        End If

    End Sub

#End Region

#End Region

End Class

#End Region
