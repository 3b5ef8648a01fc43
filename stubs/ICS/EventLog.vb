' Stand-in for the outside assembly ICS.Libraries.EventLog: the event log, its messages, the tracer base and the trace helpers.
Namespace ICS.Libraries.EventLog

    ''' <summary>
    ''' Level of an event message. Level 0 (no member) marks hardware messages.
    ''' </summary>
    Public Enum EventLogLevel
        Std = 1
        Status = 2
        Warning = 3
        DebugWarning = 4
        TransError = 5
        Internal = 6
        InternalError = 7
    End Enum

    ''' <summary>
    ''' A message of the event log.
    ''' </summary>
    Public Class CEventMessage

        Private ReadOnly m_Level As EventLogLevel
        Private ReadOnly m_Text As String

        Public Sub New(ByVal aLevel As EventLogLevel, ByVal astrText As String)
            m_Level = aLevel
            m_Text = astrText
        End Sub

        Public ReadOnly Property Level() As EventLogLevel
            Get
                Return m_Level
            End Get
        End Property

        Public ReadOnly Property Text() As String
            Get
                Return m_Text
            End Get
        End Property

    End Class

    ''' <summary>
    ''' An event log: it receives the reported messages.
    ''' </summary>
    Public Interface IEventLog
        Sub Report(ByVal aEventMsg As CEventMessage)
    End Interface

    ''' <summary>
    ''' Base of the event logs that pass the messages on to a tracer.
    ''' </summary>
    Public MustInherit Class CEventTracer
        Implements IEventLog

        Protected Sub New()
        End Sub

        Protected MustOverride Sub IEventLog_Report(ByVal aEventMsg As CEventMessage) Implements IEventLog.Report

    End Class

    ''' <summary>
    ''' Trace helpers: each reports one message to the event log; without an event log nothing
    ''' is reported.
    ''' </summary>
    Public NotInheritable Class CTraceLog

        Private Sub New()
        End Sub

        Public Shared Sub TraceCC(ByVal aEventLog As IEventLog, ByVal astrFormat As String, ByVal ParamArray aArgs() As Object)
            Report(aEventLog, EventLogLevel.Std, String.Format(astrFormat, aArgs))
        End Sub

        Public Shared Sub TraceWarningCC(ByVal aEventLog As IEventLog, ByVal astrFormat As String, ByVal ParamArray aArgs() As Object)
            Report(aEventLog, EventLogLevel.Warning, String.Format(astrFormat, aArgs))
        End Sub

        Public Shared Sub TraceErrorCC(ByVal aEventLog As IEventLog, ByVal astrFormat As String, ByVal ParamArray aArgs() As Object)
            Report(aEventLog, EventLogLevel.InternalError, String.Format(astrFormat, aArgs))
        End Sub

        Public Shared Sub TraceErrorExceptionCC(ByVal aEventLog As IEventLog, ByVal aException As Exception)
            Report(aEventLog, EventLogLevel.InternalError, aException.ToString())
        End Sub

        Private Shared Sub Report(ByVal aEventLog As IEventLog, ByVal aLevel As EventLogLevel, ByVal astrText As String)
            If aEventLog Is Nothing Then Return
            aEventLog.Report(New CEventMessage(aLevel, astrText))
        End Sub

    End Class

End Namespace
