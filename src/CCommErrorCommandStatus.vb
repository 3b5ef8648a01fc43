Imports MIDETRA.DTM.Model.CommunicationModel

''' <summary>
''' Command status for a communication error code and its text, e.g. the status that
''' CDtmServer.ExecuteCompleted attaches to commands without a category.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class CCommErrorCommandStatus
    Inherits CCommandStatus

    Public Sub New(ByVal anCode As Integer, ByVal astrText As String)
        MyBase.New(anCode, astrText)
    End Sub

End Class
