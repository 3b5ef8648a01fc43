' Stand-in for the outside assembly MIDETRA.DTM.FDT.Runtime: the listener of an asynchronous process's progress and finish.
Namespace MIDETRA.DTM.FDT.Runtime

    Public Interface IRTProgress
        Sub OnProcessProgress(ByVal aInvokeId As String, ByVal aPercent As Short, ByVal aExtraData As Object)
        Sub OnProcessFinished(ByVal aInvokeId As String, ByVal aExtraData As Object)
    End Interface

End Namespace
