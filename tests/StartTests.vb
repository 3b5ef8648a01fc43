Imports ExampleDeviceDtm
Imports MIDETRA.DTM.DeviceDTM.Business
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The frame starts and closes the example DTM.
''' </summary>
Public Class StartTests

    ''' <summary>
    ''' Folder of the assembly holding CExampleDtm, taken from its CodeBase URI as a local path; it
    ''' is the default DTM path and the source of every copied XMLData tree.
    ''' </summary>
    Friend Shared ReadOnly InstallationPath As String = IO.Path.GetDirectoryName(New Uri(GetType(CExampleDtm).Assembly.CodeBase).LocalPath)

    ''' <summary>
    ''' A copy of the example's XMLData in an installation folder of its own; its path.
    ''' </summary>
    Friend Shared Function CopyInstallation() As String
        ' A fresh folder named by a GUID in "N" form (32 hex digits, no hyphens), so no two tests
        ' share config files.
        Dim lPath As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        For Each lFile As String In IO.Directory.GetFiles(IO.Path.Combine(InstallationPath, "XMLData"), "*", IO.SearchOption.AllDirectories)
            ' Cutting the InstallationPath prefix keeps the separator and the XMLData part: with
            ' root R, the file R\XMLData\a.xml becomes lPath\XMLData\a.xml.
            Dim lCopy As String = lPath & lFile.Substring(InstallationPath.Length)
            ' File.Copy creates no folders, so each target folder is made first; this is a no-op
            ' when it already exists.
            IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(lCopy))
            IO.File.Copy(lFile, lCopy)
        Next
        Return lPath
    End Function

    ''' <summary>
    ''' The frame's part: a context, the concrete DTM (on the example's installation, or on the
    ''' one at astrPath), Environment and InitNew.
    ''' </summary>
    Friend Shared Function StartDtm(ByVal aContext As CDtmContext, ByVal aFrame As FrameStandIn.CFrame, ByVal abSuppressModelVerify As Boolean, ByRef aInitialized As Boolean, Optional ByVal astrPath As String = Nothing) As CExampleDtm
        ' Only Nothing falls back to InstallationPath; an empty astrPath is passed on as it is.
        Dim lDtm As New CExampleDtm(aContext, If(astrPath, InstallationPath), abSuppressModelVerify)
        Dim lFdtDtm As Jigfdt.Fdt100.IDtm = lDtm
        ' Environment runs before InitNew and hands over the system tag "Tag1", which the first
        ' test later finds in the mirror.
        Assert.True(lFdtDtm.Environment("Tag1", aFrame))
        ' InitNew's result goes back through aInitialized rather than an assert, so the refusal
        ' test can see False.
        aInitialized = lFdtDtm.InitNew(String.Empty)
        Return lDtm
    End Function

    <Fact>
    Public Sub Start_BehindTheCheck_FillsMirrorReadsConfigInitsAndClosesTracer()
        Dim lContext As New CDtmContext()
        Dim lInitialized As Boolean
        Dim lDtm As CExampleDtm = StartDtm(lContext, New FrameStandIn.CFrame(), True, lInitialized)
        Assert.True(lInitialized)

        Dim lServer As CDtmServer = CType(lDtm.DataServer, CDtmServer)
        Assert.Equal(100.0F, CSng(lServer.GetParameter("_PARAMETER.UPPER_RANGE").Value))
        Assert.Equal("EXAMPLE", lServer.GetParameter("_MAIN.DEVICE_TAG").Value)
        ' The expected watchdog timeout is written as 30 * 1000, i.e. 30000.
        Assert.Equal(30 * 1000, lContext.Communicator.WatchDogTimeout)
        Assert.Equal("Tag1", lServer.DtmMirror.SystemTag)
        Assert.Equal(lContext.DtmDeviceInfo.DeviceName, lServer.DtmMirror.DeviceName)
        Assert.False(String.IsNullOrEmpty(lServer.DtmMirror.DeviceName))

        ' Releasing the environment has to happen before the log is read, because the test expects
        ' the last line to be "End Trace".
        Assert.True(CType(lDtm, Jigfdt.Fdt100.IDtm).ReleaseEnvironment())
        Dim lLog As String = IO.Path.Combine(lContext.XmlHelpers.AppDataPath, "ExampleDeviceDtm.log")
        ' TrimEnd drops the trailing line break, so the last element is the final text line and
        ' not an empty string.
        Dim lLines As String() = IO.File.ReadAllText(lLog).TrimEnd().Split(ControlChars.Lf)
        Assert.Contains("End Trace", lLines(lLines.Length - 1))
    End Sub

    <Fact>
    Public Sub ConfigValue_WithADecimalPoint_IsReadTheSameInACommaCulture()
        Dim lPath As String = CopyInstallation()
        Dim lConfig As String = IO.Path.Combine(lPath, "XMLData", "ExampleDeviceDtm.xml")
        ' The Ratio entry goes straight after the FDT section's opening tag, and Replace puts it
        ' after every such tag.
        IO.File.WriteAllText(lConfig, IO.File.ReadAllText(lConfig).Replace("<Section Name=""FDT"">", "<Section Name=""FDT""><Entry Name=""Ratio"">2.5</Entry>"))
        Dim lInitialized As Boolean
        Dim lDtm As CExampleDtm = StartDtm(New CDtmContext(), New FrameStandIn.CFrame(), True, lInitialized, lPath)
        Dim lCulture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        ' de-DE uses a comma as its decimal separator, so this culture is set after startup and
        ' only for the read of "2.5".
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            Assert.Equal(2.5, lDtm.DTMConfigFile.GetConfigValue("FDT.Ratio", 0.0))
        Finally
            ' The old culture is put back even if the assert fails, so later tests on this thread
            ' are not affected.
            Threading.Thread.CurrentThread.CurrentCulture = lCulture
        End Try
    End Sub

    <Fact>
    Public Sub Start_WithTheCheckInForce_IsRefused()
        Dim lFrame As New FrameStandIn.CFrame()
        Dim lInitialized As Boolean
        ' False leaves the check in force, so InitNew is expected to fail.
        Dim lDtm As CExampleDtm = StartDtm(New CDtmContext(), lFrame, False, lInitialized)

        Assert.False(lInitialized)
        Dim lLicenceText As String = CType(lDtm.DataServer, CDtmServer).GetAllDictonaryText("Lic.SignaturInvalidDTMFailed")
        ' The refusal must reach the frame's error log as the dictionary text for the licence key.
        Assert.Contains(lLicenceText, lFrame.ErrorLog)
    End Sub

End Class
