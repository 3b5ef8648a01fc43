' Pairs a client invoke id with the IRTProgress object it came from; AuditTrailText and
' ServerInvokeId start empty and stay so until something writes to these public fields.
Imports System.Runtime.InteropServices

''' <summary>
''' Transaction data holder.
''' </summary>
<ComVisible(False)> _
Friend Class CClientTransaction
#Region "Members"
    Public ClientInvokeId As String = String.Empty
    Public Client As FDT.Runtime.IRTProgress = Nothing
    Public AuditTrailText As String = String.Empty
    Public ServerInvokeId As String = String.Empty
#End Region

#Region "Construction and Destruction"
    ''' <summary>
    ''' Constructor.
    ''' </summary>
    Public Sub New(ByVal aClientInvokeId As String, ByVal aClient As FDT.Runtime.IRTProgress)
        Me.ClientInvokeId = aClientInvokeId
        Me.Client = aClient
    End Sub
#End Region
End Class
