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
    ''' The trace service: where and what is traced. Messages below SeverityFilter are dropped;
    ''' the others go to the destination (LogFile: appended to the file LogName; eAutoSelect:
    ''' System.Diagnostics.Trace; None: nowhere). Messages of Error and above also go to
    ''' MessageDelegate, whatever the filter. The log starts with StartLine and Close ends it
    ''' with EndLine; after Close nothing more is traced.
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
        ''' <summary>
        ''' Bytes of earlier trace that are kept: a log file that has grown past this size is
        ''' moved to LogName + ".bak" when the log starts.
        ''' </summary>
        Public Property EnsuredLogSize As Integer
        ''' <summary>
        ''' The character that indents a message once per call depth; vbNullChar: no indent.
        ''' </summary>
        Public Property IndentChar As Char
        Public Property StartLine As String
        Public Property EndLine As String

        Private m_bStarted As Boolean
        Private m_bClosed As Boolean

        ' One name per severity value (several member names share a value).
        Private Shared ReadOnly SeverityNames() As String = {"Debug", "FunctionalTrace", "Normal", "Info", "Highlight", "ActionStatus", "Warning", "Error", "Exception", "FaultError", "FatalError"}

        ' The method tracer's call depth at the message being traced; the log indents by it.
        Friend CallDepth As Integer

        Public Overrides Sub TraceMessage(ByVal aMessage As String, ByVal aSeverity As ITracer.RTSeverity, ByVal aSource As String)
            If m_bClosed Then Return
            Dim source As String = SourcePrefix & aSource
            If aSeverity >= SeverityFilter Then
                Dim indent As String = If(IndentChar = vbNullChar, "", New String(IndentChar, CallDepth))
                WriteLine(String.Format("{0:yyyy-MM-dd HH:mm:ss.fff} {1,-15} {2}: {3}{4}", DateTime.Now, SeverityNames(aSeverity), source, indent, aMessage))
            End If
            If aSeverity >= RTSeverity.Error AndAlso MessageDelegate IsNot Nothing Then
                MessageDelegate.Invoke(aMessage, aSeverity, source)
            End If
        End Sub

        Public Sub Close()
            If m_bClosed Then Return
            If m_bStarted AndAlso EndLine IsNot Nothing Then WriteLine(EndLine)
            m_bClosed = True
        End Sub

        Private Sub WriteLine(ByVal aLine As String)
            If Destination = TraceDestination.None Then Return
            If Not m_bStarted Then
                m_bStarted = True
                If Destination = TraceDestination.LogFile AndAlso EnsuredLogSize > 0 AndAlso System.IO.File.Exists(LogName) AndAlso
                   New System.IO.FileInfo(LogName).Length > EnsuredLogSize Then
                    System.IO.File.Copy(LogName, LogName & ".bak", True)
                    System.IO.File.Delete(LogName)
                End If
                If StartLine IsNot Nothing Then WriteLine(StartLine)
            End If
            If Destination = TraceDestination.LogFile Then
                System.IO.File.AppendAllText(LogName, aLine & Environment.NewLine)
            Else
                System.Diagnostics.Trace.WriteLine(aLine)
            End If
        End Sub

    End Class

    ''' <summary>
    ''' Traces method entries and exits (severity Debug, indented by call depth), messages and
    ''' exceptions through a trace service. Without a trace service nothing is written, but the
    ''' call depth is still kept.
    ''' </summary>
    Public Class CMethodTracer

        Public Property TraceService As CTraceService
        Public Property LeaveMethodDelegate As DLeaveMethod
        ''' <summary>
        ''' Arguments longer than this are shortened in trace output; the default is 750.
        ''' </summary>
        Public Property MaxArgumentLength As Integer = 750

        ' The entered methods, innermost on top; their count is the call depth.
        Private ReadOnly m_Methods As New System.Collections.Generic.Stack(Of System.Reflection.MethodBase)

        Public Sub EnterMethod(ByVal aMethod As System.Reflection.MethodBase, ByVal ParamArray aArguments() As Object)
            Dim args As New System.Collections.Generic.List(Of String)
            If aArguments IsNot Nothing Then
                For Each arg As Object In aArguments
                    args.Add(FormatValue(arg))
                Next
            End If
            Trace(aMethod, "Enter (" & String.Join(", ", args) & ")", ITracer.RTSeverity.Debug)
            m_Methods.Push(aMethod)
        End Sub

        Public Sub LeaveMethod()
            Leave("Leave")
        End Sub

        Public Sub LeaveMethod(ByVal aReturnValue As Object)
            Leave("Leave = " & FormatValue(aReturnValue))
        End Sub

        Public Sub ReportMessage(ByVal aMessage As String, ByVal aSeverity As ITracer.RTSeverity)
            Trace(CurrentMethod(), aMessage, aSeverity)
        End Sub

        Public Sub ReportMessage(ByVal aMethod As System.Reflection.MethodBase, ByVal aMessage As String, ByVal aDetail As String, ByVal aSeverity As ITracer.RTSeverity)
            Trace(aMethod, aMessage & " (" & aDetail & ")", aSeverity)
        End Sub

        Public Sub ReportException(ByVal aException As Exception, Optional ByVal aMethod As System.Reflection.MethodBase = Nothing)
            If aMethod Is Nothing Then aMethod = CurrentMethod()
            Trace(aMethod, aException.GetType().Name & ": " & aException.Message, ITracer.RTSeverity.Exception)
        End Sub

        ''' <summary>
        ''' The assembly's title, or its name when it has none.
        ''' </summary>
        Public Shared Function GetAssemblyTitle(ByVal aAssembly As System.Reflection.Assembly) As String
            Dim title = CType(Attribute.GetCustomAttribute(aAssembly, GetType(System.Reflection.AssemblyTitleAttribute)), System.Reflection.AssemblyTitleAttribute)
            If title IsNot Nothing AndAlso title.Title <> "" Then Return title.Title
            Return aAssembly.GetName().Name
        End Function

        ' Leaves the innermost method, then tells LeaveMethodDelegate the depth that remains.
        Private Sub Leave(ByVal aMessage As String)
            If m_Methods.Count = 0 Then Return
            Dim method As System.Reflection.MethodBase = m_Methods.Pop()
            Trace(method, aMessage, ITracer.RTSeverity.Debug)
            If LeaveMethodDelegate IsNot Nothing Then LeaveMethodDelegate.Invoke(method, m_Methods.Count)
        End Sub

        Private Function CurrentMethod() As System.Reflection.MethodBase
            If m_Methods.Count = 0 Then Return Nothing
            Return m_Methods.Peek()
        End Function

        Private Function FormatValue(ByVal aValue As Object) As String
            Dim text As String = If(aValue Is Nothing, "Nothing", aValue.ToString())
            If MaxArgumentLength >= 0 AndAlso text.Length > MaxArgumentLength Then text = text.Substring(0, MaxArgumentLength) & "..."
            Return text
        End Function

        Private Sub Trace(ByVal aMethod As System.Reflection.MethodBase, ByVal aMessage As String, ByVal aSeverity As ITracer.RTSeverity)
            If TraceService Is Nothing Then Return
            Dim source As String = ""
            If aMethod IsNot Nothing Then source = If(aMethod.DeclaringType Is Nothing, "", aMethod.DeclaringType.Name & ".") & aMethod.Name
            TraceService.CallDepth = m_Methods.Count
            TraceService.TraceMessage(aMessage, aSeverity, source)
        End Sub

    End Class

End Namespace
