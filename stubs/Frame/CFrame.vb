' Stand-in for the FDT frame application: the container it hands to a DTM, keeping the DTM's error messages.
Namespace FrameStandIn

    ''' <summary>
    ''' The frame's container; the error messages the DTMs send land in ErrorLog.
    ''' </summary>
    Public Class CFrame
        Implements Jigfdt.Fdt100.IFdtContainer

        Public ReadOnly Property ErrorLog As New List(Of String)()

        Private Sub OnErrorMessage(ByVal systemTag As String, ByVal errorMessage As String) Implements Jigfdt.Fdt100.IFdtContainer.OnErrorMessage
            ErrorLog.Add(errorMessage)
        End Sub

        ''' <summary>
        ''' The system tags of the DTMs that asked for a save, in order; the frame saves (True).
        ''' </summary>
        Public ReadOnly Property SaveRequests As New List(Of String)()

        Private Function SaveRequest(ByVal systemTag As String) As Boolean Implements Jigfdt.Fdt100.IFdtContainer.SaveRequest
            SaveRequests.Add(systemTag)
            Return True
        End Function

    End Class

End Namespace
