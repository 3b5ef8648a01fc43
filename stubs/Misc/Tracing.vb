' Stand-in for the outside assembly MIDETRA.DTM.Global.Tracing: the trace service, the method tracer and the tracer's severities.
Namespace MIDETRA.DTM.[Global].Tracing

    ''' <summary>
    ''' Called when a traced method is left, with the method and the call depth that remains.
    ''' </summary>
    Public Delegate Sub DLeaveMethod(ByVal aLeftMethod As System.Reflection.MethodBase, ByVal aRemainingCallDepth As Integer)

    ''' <summary>
    ''' Called with each message that the trace service traces.
    ''' </summary>
    Public Delegate Sub DTracedMessage(ByVal aMessage As String, ByVal aSeverity As ITracer.RTSeverity, ByVal aSource As String)

    ''' <summary>
    ''' A receiver of trace messages. It is a class, not an interface, because the callers read
    ''' the constant RT_SEV_INFO through it.
    ''' </summary>
    Public MustInherit Class ITracer

        ''' <summary>
        ''' Severities in rising order; the callers compare them with &lt; and &gt;. Names that
        ''' mean the same share one value.
        ''' </summary>
        Public Enum RTSeverity
            [Debug] = 0
            RTSDEBUG = [Debug]
            FunctionalTrace = 1
            Normal = 2
            Info = 3
            rtInfo = Info
            RTSINFO = Info
            RTSHIGHLIGHT = 4
            ActionStatus = 5
            Warning = 6
            RTSWARN = Warning
            [Error] = 7
            RTSERR = [Error]
            Exception = 8
            FaultError = 9
            rtFatalErr = 10
        End Enum

        Public Const RT_SEV_INFO As RTSeverity = RTSeverity.Info

        Public MustOverride Sub TraceMessage(ByVal aMessage As String, ByVal aSeverity As RTSeverity, ByVal aSource As String)

    End Class

    ''' <summary>
    ''' The trace service: where and what is traced.
    ''' </summary>
    Public Class CTraceService
        Inherits ITracer

        Public Enum TraceDestination
            None = 0
            LogFile = 1
            eAutoSelect = 2
        End Enum

        Public Property SourcePrefix As String
        Public Property MessageDelegate As DTracedMessage
        Public Property Destination As TraceDestination
        Public Property SeverityFilter As ITracer.RTSeverity
        Public Property LogName As String
        Public Property EnsuredLogSize As Integer
        Public Property IndentChar As Char
        Public Property StartLine As String
        Public Property EndLine As String

        Public Overrides Sub TraceMessage(ByVal aMessage As String, ByVal aSeverity As ITracer.RTSeverity, ByVal aSource As String)
            Throw New NotImplementedException()
        End Sub

        Public Sub Close()
            Throw New NotImplementedException()
        End Sub

    End Class

    ''' <summary>
    ''' Traces method entries and exits, messages and exceptions through a trace service.
    ''' </summary>
    Public Class CMethodTracer

        Public Property TraceService As CTraceService
        Public Property LeaveMethodDelegate As DLeaveMethod
        ''' <summary>
        ''' Arguments longer than this are shortened in trace output; the default is 750.
        ''' </summary>
        Public Property MaxArgumentLength As Integer = 750

        Public Sub EnterMethod(ByVal aMethod As System.Reflection.MethodBase, ByVal ParamArray aArguments() As Object)
            Throw New NotImplementedException()
        End Sub

        Public Sub LeaveMethod()
            Throw New NotImplementedException()
        End Sub

        Public Sub LeaveMethod(ByVal aReturnValue As Object)
            Throw New NotImplementedException()
        End Sub

        Public Sub ReportMessage(ByVal aMessage As String, ByVal aSeverity As ITracer.RTSeverity)
            Throw New NotImplementedException()
        End Sub

        Public Sub ReportMessage(ByVal aMethod As System.Reflection.MethodBase, ByVal aMessage As String, ByVal aDetail As String, ByVal aSeverity As ITracer.RTSeverity)
            Throw New NotImplementedException()
        End Sub

        Public Sub ReportException(ByVal aException As Exception, Optional ByVal aMethod As System.Reflection.MethodBase = Nothing)
            Throw New NotImplementedException()
        End Sub

        Public Shared Function GetAssemblyTitle(ByVal aAssembly As System.Reflection.Assembly) As String
            Throw New NotImplementedException()
        End Function

    End Class

End Namespace
