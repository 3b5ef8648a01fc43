' The example's concrete device DTM on the business layer's CDeviceDtm.
Imports MIDETRA.DTM.DeviceDTM.Business

''' <summary>
''' The example device DTM. Its XML data (device description, configuration) is in XMLData beside the assembly.
''' </summary>
Public Class CExampleDtm
    Inherits CDeviceDtm

    Public Sub New(ByVal aRtContext As CDtmContext, ByVal aInstallationPath As String)
        Me.New(aRtContext, aInstallationPath, False)
    End Sub

    ''' <summary>
    ''' abSuppressModelVerify True skips the licence check (for tests of the further path).
    ''' </summary>
    Public Sub New(ByVal aRtContext As CDtmContext, ByVal aInstallationPath As String, ByVal abSuppressModelVerify As Boolean)
        MyBase.New(aRtContext, aInstallationPath, abSuppressModelVerify)
        Create()
    End Sub

    ''' <summary>
    ''' The example's data model, with its channel.
    ''' </summary>
    Protected Overrides Function CreateDataModel(ByVal aRtContext As MIDETRA.DTM.FDT.Runtime.CRTContext) As CDtmDataModel
        Return New CExampleDataModel(aRtContext)
    End Function

    ''' <summary>
    ''' The DTM's name, vendor and version from its DTM information, in the frame's message dialog.
    ''' </summary>
    Public Overrides Sub AboutDialog()
        Dim lInfo As MIDETRA.DTM.FDT.Runtime.RTDtmInfo = RTContext.DataModel.DtmInformation.GetDtmInfo()
        RTContext.DisplayMessage(lInfo.Name & System.Environment.NewLine & lInfo.Vendor & System.Environment.NewLine & lInfo.Version, lInfo.Name, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Information)
    End Sub

End Class
