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

        ''' <summary>
        ''' The holder of each system tag's data set lock.
        ''' </summary>
        Private ReadOnly m_Locks As New Dictionary(Of String, Object)()

        Private Function LockDataSet(ByVal systemTag As String, ByVal owner As Object) As Boolean Implements Jigfdt.Fdt100.IFdtContainer.LockDataSet
            If m_Locks.ContainsKey(systemTag) AndAlso m_Locks(systemTag) IsNot owner Then Return False
            m_Locks(systemTag) = owner
            Return True
        End Function

        Private Function UnlockDataSet(ByVal systemTag As String, ByVal owner As Object) As Boolean Implements Jigfdt.Fdt100.IFdtContainer.UnlockDataSet
            If DataSetLockOwner(systemTag) IsNot owner Then Return False
            Return m_Locks.Remove(systemTag)
        End Function

        Private Function DataSetLockOwner(ByVal systemTag As String) As Object Implements Jigfdt.Fdt100.IFdtContainer.DataSetLockOwner
            Dim lOwner As Object = Nothing
            m_Locks.TryGetValue(systemTag, lOwner)
            Return lOwner
        End Function

        ''' <summary>
        ''' The frame's user answers every dialog with Cancel when set, else with OK (Yes); DialogTexts keeps the questions.
        ''' </summary>
        Public Property AnswersCancel As Boolean
        Public ReadOnly Property DialogTexts As New List(Of String)()
        ''' <summary>
        ''' The function calls of the print requests, of the user interfaces opened and the invoke ids of those closed.
        ''' </summary>
        Public ReadOnly Property PrintedCalls As New List(Of String)()
        Public ReadOnly Property OpenedControls As New List(Of String)()
        Public ReadOnly Property ClosedControls As New List(Of String)()

        Private Function DisplayMessage(ByVal systemTag As String, ByVal text As String, ByVal buttons As System.Windows.Forms.MessageBoxButtons) As System.Windows.Forms.DialogResult Implements Jigfdt.Fdt100.IFdtContainer.DisplayMessage
            DialogTexts.Add(text)
            If AnswersCancel Then Return System.Windows.Forms.DialogResult.Cancel
            If buttons = System.Windows.Forms.MessageBoxButtons.YesNo OrElse buttons = System.Windows.Forms.MessageBoxButtons.YesNoCancel Then Return System.Windows.Forms.DialogResult.Yes
            Return System.Windows.Forms.DialogResult.OK
        End Function

        Private Sub OnPrint(ByVal systemTag As String, ByVal functionCall As String) Implements Jigfdt.Fdt100.IFdtContainer.OnPrint
            PrintedCalls.Add(functionCall)
        End Sub

        Private Function OpenActiveXControlRequest(ByVal systemTag As String, ByVal functionCall As String) As Boolean Implements Jigfdt.Fdt100.IFdtContainer.OpenActiveXControlRequest
            OpenedControls.Add(functionCall)
            Return True
        End Function

        Private Function CloseActiveXControlRequest(ByVal invokeId As String) As Boolean Implements Jigfdt.Fdt100.IFdtContainer.CloseActiveXControlRequest
            ClosedControls.Add(invokeId)
            Return True
        End Function

    End Class

End Namespace
