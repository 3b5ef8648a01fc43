Imports ExampleDeviceDtm
Imports MIDETRA.DTM.DeviceDTM.Business
Imports MIDETRA.DTM.FDT.Runtime
Imports MIDETRA.DTM.GUI.Interface.Remoting
Imports Xunit

''' <summary>
''' The frame sets the parent's channel to the example device; up- and download of the whole data set.
''' </summary>
Public Class CommunicationTests

    Private Const Hart As String = "{036D1498-387B-11D4-86E1-00E0987270B9}"
    ''' <summary>
    ''' xUnit builds a new instance of the class for each test, so every test gets its own context,
    ''' frame, GUI observer, device and channel, and the constructor starts a fresh DTM on them.
    ''' </summary>
    Private ReadOnly m_Context As New CDtmContext()
    Private ReadOnly m_Frame As New FrameStandIn.CFrame()
    Private ReadOnly m_Dtm As CExampleDtm
    Private ReadOnly m_Server As CDtmServer
    Private ReadOnly m_Gui As New GuiStandIn.CGuiObserver("Gui1", "2")
    Private ReadOnly m_Device As New DeviceStandIn.CDevice(IO.Path.Combine(StartTests.InstallationPath, "XMLData", "DTMDataModel.xml"), 0)
    ''' <summary>
    ''' Requests sent through the channel are served only when Deliver is called: an order is
    ''' triggered first and values are checked after Deliver.
    ''' </summary>
    Private ReadOnly m_Channel As New FrameStandIn.CParentCommunication(m_Device, Hart)

    ''' <summary>
    ''' Starts the DTM on the shared context and frame and registers m_Gui, so the events the data
    ''' server raises for GUIs are recorded and can be read through Events.
    ''' </summary>
    Public Sub New()
        Dim lInitialized As Boolean
        m_Dtm = StartTests.StartDtm(m_Context, m_Frame, True, lInitialized)
        m_Server = CType(m_Dtm.DataServer, CDtmServer)
        m_Dtm.DataServer.RegisterGuiObserver(CType(0, IGUIObserver.eControlingContext), m_Gui)
    End Sub

    ''' <summary>
    ''' SetCommunication and ReleaseCommunication are called through the Jigfdt IDtm interface, the
    ''' way a frame calls the DTM.
    ''' </summary>
    Private ReadOnly Property Fdt As Jigfdt.Fdt100.IDtm
        Get
            Return m_Dtm
        End Get
    End Property

    ''' <summary>
    ''' Gives the values of the recorded events of one type, in the order they arrived. For example,
    ''' after a connect and a release, OnlineCommunication gives {True, False}.
    ''' </summary>
    Private Function Events(ByVal aEvent As IGUIObserver.GuiManEventType) As Object()
        Return m_Gui.Events.Where(Function(aPair) aPair.Key = aEvent).Select(Function(aPair) aPair.Value).ToArray()
    End Function

    ''' <summary>
    ''' Connects and asserts that this succeeds. A DTM that is already on line fails that assert,
    ''' because a second SetCommunication is refused. It then starts the order straight on the data
    ''' model, lets the channel carry it out, and returns whether the order started.
    ''' </summary>
    Private Function UpDownload(ByVal abDownload As Boolean) As Boolean
        Assert.True(Fdt.SetCommunication(m_Channel))
        Dim lbStarted As Boolean = m_Context.DataModel.TriggerUpDownload(Guid.NewGuid().ToString(), String.Empty, abDownload)
        m_Channel.Deliver()
        Return lbStarted
    End Function

    <Fact>
    Public Sub SetCommunication_TakesThePlugInsProtocolOnce_AndIsReleased()
        Assert.True(Fdt.SetCommunication(m_Channel))
        Assert.Equal("5", CType(m_Context.Communicator.CommProtocolObject, CHartCommProtocol).ProtocolRevision)
        Assert.Equal(3, m_Context.Communicator.CommunicationErrorRetries)
        Assert.Equal(ConnectionStates.OnlineConnected, m_Dtm.DataServer.Communicator.CommState)
        Assert.Equal(New Object() {True}, Events(IGUIObserver.GuiManEventType.OnlineCommunication))

        ' A second SetCommunication while connected is refused and raises no OnlineCommunication
        ' event, as the {True, False} check after the release shows.
        Assert.False(Fdt.SetCommunication(m_Channel))

        ' Releasing drops the protocol object and goes OnlineDisconnected, after which the same
        ' channel can be set again.
        Assert.True(Fdt.ReleaseCommunication())
        Assert.Null(m_Context.Communicator.CommProtocolObject)
        Assert.Equal(ConnectionStates.OnlineDisconnected, m_Dtm.DataServer.Communicator.CommState)
        Assert.Equal(New Object() {True, False}, Events(IGUIObserver.GuiManEventType.OnlineCommunication))
        Assert.True(Fdt.SetCommunication(m_Channel))
    End Sub

    <Fact>
    Public Sub SetCommunication_IsRefused_WithoutMatchingProtocol_WhileTheAddressIsModified_AndForNothing()
        ' This protocol id differs from Hart in one digit. It is refused and logged with the
        ' Not_supported_protocol text.
        Assert.False(Fdt.SetCommunication(New FrameStandIn.CParentCommunication(m_Device, "{036D1499-387B-11D4-86E1-00E0987270B9}")))
        Assert.Contains(m_Server.GetLanguageText("Not_supported_protocol"), m_Frame.ErrorLog)

        ' Setting the address under the GUI's client key leaves a modified value, and
        ' SetCommunication is refused while it stands.
        m_Server.DtmServerContext.ClientKey = "Gui1"
        m_Server.GetParameter("_MAIN.DEVICE_ADDRESS").Value = 5
        Assert.False(Fdt.SetCommunication(m_Channel))
        Assert.Contains(m_Server.GetLanguageText("CommSetFailedDueModParams"), m_Frame.ErrorLog)

        ' Nothing is refused as well. None of the refusals in this test sets a protocol object or
        ' raises an OnlineCommunication event.
        Assert.False(Fdt.SetCommunication(Nothing))
        Assert.Null(m_Context.Communicator.CommProtocolObject)
        Assert.Empty(Events(IGUIObserver.GuiManEventType.OnlineCommunication))
    End Sub

    <Fact>
    Public Sub Upload_BringsTheDevicesValuesIntoTheMirror()
        ' The device values differ from the mirror's, so the checks below pass only if the upload
        ' took them. With BusyAnswers set to 2, the upload must still end with every value, after
        ' five requests in all.
        m_Device.Values("_PARAMETER.UPPER_RANGE") = 250.5F
        m_Device.Values("_PARAMETER.MESSAGE") = "From the device"
        m_Device.Values("_PARAMETER.PV") = 12.25F
        m_Device.BusyAnswers = 2

        Assert.True(UpDownload(False))

        Assert.Equal(250.5F, m_Server.GetParameter("_PARAMETER.UPPER_RANGE").Value)
        Assert.Equal("From the device", m_Server.GetParameter("_PARAMETER.MESSAGE").Value)
        Assert.Equal(12.25F, m_Server.GetParameter("_PARAMETER.PV").Value)
        Assert.Equal(5, m_Device.Requests.Count)
        ' A finished upload leaves the data not saved and marked as loaded from the device, asks
        ' the frame once to save "Tag1", and leaves no error text on the parameter.
        Assert.Equal(IRTPersist.RTDataPersistState.NotSaved, m_Context.DtmDataState.DataPersistState)
        Assert.True(m_Server.DtmServerContext.DtmDataState.LoadedfromDevice)
        Assert.Contains(IGUIObserver.GuiManEventType.GuiManEventProcessProgress, m_Gui.Events.Select(Function(aPair) aPair.Key))
        Assert.Equal(New String() {"Tag1"}, m_Frame.SaveRequests)
        Assert.Equal(String.Empty, m_Server.GetParameter("_PARAMETER.UPPER_RANGE").ErrorText)
    End Sub

    <Fact>
    Public Sub Download_WritesTheMirrorsValuesIntoTheDevice()
        ' The mirror is changed first, so the device values checked below can only come from the
        ' download. The audit trail then holds four events in all.
        m_Server.GetParameter("_PARAMETER.UPPER_RANGE").Value = 42.5F
        m_Server.GetParameter("_PARAMETER.MESSAGE").Value = "To the device"

        Assert.True(UpDownload(True))

        Assert.Equal(42.5F, m_Device.Values("_PARAMETER.UPPER_RANGE"))
        Assert.Equal("To the device", m_Device.Values("_PARAMETER.MESSAGE"))
        Assert.Equal(4, m_Context.AuditTrail.Events.Count)
    End Sub

    ''' <summary>
    ''' The example's description with a block of further device data types (an integer, a
    ''' 3-byte integer, a double, a date, a 32-bit bit field) and the commands that read and write
    ''' them, in the installation at aPath; the example DTM started on it, on line to its device.
    ''' </summary>
    Private Shared Function StartOnTypes(ByVal aPath As String, ByVal aFrame As FrameStandIn.CFrame, ByRef aDevice As DeviceStandIn.CDevice, ByRef aChannel As FrameStandIn.CParentCommunication) As CExampleDtm
        ' Edits the description inside the copied installation before the DTM starts. The DTM and
        ' the device are both built from the saved file, so both see the _TYPES block and its
        ' commands.
        Dim lDescription As String = IO.Path.Combine(aPath, "XMLData", "DTMDataModel.xml")
        Dim lDocument As New Xml.XmlDocument()
        lDocument.Load(lDescription)
        ' These are the four parameters that READ_TYPES and WRITE_TYPES carry, in this order. MASK
        ' is carried only by its own pair of commands.
        Dim lItems As String = "<Parameter Name='_TYPES.COUNT' /><Parameter Name='_TYPES.OFFSET' /><Parameter Name='_TYPES.FACTOR' /><Parameter Name='_TYPES.CALIBRATED' />"
        ' COUNT is a 4-byte Int32, and OFFSET a 3-byte one (Length 3, range -8388608 to 8388607).
        ' FACTOR is a Double, CALIBRATED a DateTime, and MASK a UInt32 bit field (FdtType
        ' bitEnumerator).
        lDocument.SelectSingleNode("/DataModel/Blocks").InnerXml &= "<Block Name='_TYPES'>" &
            "<Parameter Name='COUNT' Type='Int32' Default='0' Access='RW' /><Parameter Name='OFFSET' Type='Int32' Length='3' Default='0' Access='RW' />" &
            "<Parameter Name='FACTOR' Type='Double' Default='1' Access='RW' /><Parameter Name='CALIBRATED' Type='DateTime' Default='2000-01-01' Access='RW' />" &
            "<Parameter Name='MASK' Type='UInt32' FdtType='bitEnumerator' Default='0' Access='RW' /></Block>"
        Dim lCommands As Xml.XmlNode = lDocument.SelectSingleNode("/DataModel/Commands")
        ' READ_MASK and WRITE_MASK go before the description's own commands, and READ_TYPES and
        ' WRITE_TYPES after them. Every response starts with a one-byte RESPONSE_CODE that is a
        ' Com item, carried only by the command.
        lCommands.InnerXml = "<Command Name='READ_MASK' Address='52' Access='Read'><Request /><Response><Com Name='RESPONSE_CODE' Type='Byte' Default='0' /><Parameter Name='_TYPES.MASK' /></Response></Command>" &
            "<Command Name='WRITE_MASK' Address='53' Access='Write'><Request><Parameter Name='_TYPES.MASK' /></Request><Response><Com Name='RESPONSE_CODE' Type='Byte' Default='0' /></Response></Command>" & lCommands.InnerXml &
            "<Command Name='READ_TYPES' Address='50' Access='Read'><Request /><Response><Com Name='RESPONSE_CODE' Type='Byte' Default='0' />" & lItems & "</Response></Command>" &
            "<Command Name='WRITE_TYPES' Address='51' Access='Write'><Request>" & lItems & "</Request><Response><Com Name='RESPONSE_CODE' Type='Byte' Default='0' /></Response></Command>"
        ' Saving overwrites the file, so callers pass a copy made by CopyInstallation and delete
        ' the copy at the end.
        lDocument.Save(lDescription)

        Dim lInitialized As Boolean
        Dim lDtm As CExampleDtm = StartTests.StartDtm(New CDtmContext(), aFrame, True, lInitialized, aPath)
        Assert.True(lInitialized)
        aDevice = New DeviceStandIn.CDevice(lDescription, 0)
        aChannel = New FrameStandIn.CParentCommunication(aDevice, Hart)
        ' The DTM is returned already on line, so callers trigger orders through DataModelRequest
        ' and must not use UpDownload, which would connect again and fail its assert.
        Assert.True(CType(lDtm, Jigfdt.Fdt100.IDtm).SetCommunication(aChannel))
        Return lDtm
    End Function

    <Fact>
    Public Sub UpAndDownload_CarryAnInteger_A3ByteInteger_ADouble_ADateAnd32BitField()
        Dim lFrame As New FrameStandIn.CFrame()
        Dim lDevice As DeviceStandIn.CDevice = Nothing
        Dim lChannel As FrameStandIn.CParentCommunication = Nothing
        Dim lPath As String = StartTests.CopyInstallation()
        Dim lDtm As CExampleDtm = StartOnTypes(lPath, lFrame, lDevice, lChannel)
        Dim lServer As CDtmServer = CType(lDtm.DataServer, CDtmServer)
        Dim lNames As String() = {"_TYPES.COUNT", "_TYPES.OFFSET", "_TYPES.FACTOR", "_TYPES.CALIBRATED"}
        ' -70000 needs all four Int32 bytes, -5000 fits OFFSET's three bytes, 0.125 is exact in a
        ' Double, and the date has no time part, so each value can come back unchanged.
        Dim lFromDevice As Object() = {-70000, -5000, 0.125, New Date(2024, 3, 5)}
        For lIndex As Integer = 0 To 3
            lDevice.Values(lNames(lIndex)) = lFromDevice(lIndex)
        Next
        ' 2147483649 is 2^31 + 1, so bits 31 and 0 are set. It lies above Int32's range, and the
        ' mirror gives it back as a Long of the same value.
        lDevice.Values("_TYPES.MASK") = 2147483649UI

        Assert.True(lDtm.DataModelRequest(Function(aModel) aModel.TriggerUpDownload(Guid.NewGuid().ToString(), String.Empty, False)))
        lChannel.Deliver()

        Assert.Equal(lFromDevice, lNames.Select(Function(aName) lServer.GetParameter(aName).Value))
        Assert.Equal(2147483649L, lServer.GetParameter("_TYPES.MASK").Value)
        ' 8388607 is the largest 3-byte signed value, and 123456 is 0x0001E240.
        Dim lToDevice As Object() = {123456, 8388607, -2.5, New Date(2025, 12, 31)}
        For lIndex As Integer = 0 To 3
            lServer.GetParameter(lNames(lIndex)).Value = lToDevice(lIndex)
        Next
        lServer.GetParameter("_TYPES.MASK").Value = 2147483650L

        Assert.True(lDtm.DataModelRequest(Function(aModel) aModel.TriggerUpDownload(Guid.NewGuid().ToString(), String.Empty, True)))
        lChannel.Deliver()

        Assert.Equal(lToDevice, lNames.Select(Function(aName) lDevice.Values(aName)))
        Assert.Equal(2147483650UI, lDevice.Values("_TYPES.MASK"))
        ' The last request is from WRITE_TYPES, the last write command in the description. After 0
        ' and its address 51 come 123456 as 00 01 E2 40, 8388607 as 7F FF FF and -2.5 as C0 04 00
        ' 00 00 00 00 00. Then 2025-12-31 follows as day 31, month 12 and year 2025 - 1900 = 125.
        Assert.Equal(New Byte() {0, 51, 0, 1, &HE2, &H40, &H7F, &HFF, &HFF, &HC0, 4, 0, 0, 0, 0, 0, 0, 31, 12, 125}, lDevice.Requests.Last())
        Assert.Empty(lFrame.DialogTexts)
        IO.Directory.Delete(lPath, True)
    End Sub

    <Fact>
    Public Sub Download_OfAValueWiderThanItsDeviceType_FailsAndTheDeviceKeepsItsValue()
        Dim lFrame As New FrameStandIn.CFrame()
        Dim lDevice As DeviceStandIn.CDevice = Nothing
        Dim lChannel As FrameStandIn.CParentCommunication = Nothing
        Dim lPath As String = StartTests.CopyInstallation()
        Dim lDtm As CExampleDtm = StartOnTypes(lPath, lFrame, lDevice, lChannel)
        ' -8388609 is one below the smallest 3-byte signed value, -8388608, so it cannot be
        ' written into OFFSET's three bytes.
        CType(lDtm.DataServer, CDtmServer).GetParameter("_TYPES.OFFSET").Value = -8388609

        lDtm.DataModelRequest(Function(aModel) aModel.TriggerUpDownload(Guid.NewGuid().ToString(), String.Empty, True))
        lChannel.Deliver()

        ' The device keeps its description default of 0. The frame's error log names the parameter
        ' and the value whose write to the request stream failed.
        Assert.Equal(0, lDevice.Values("_TYPES.OFFSET"))
        Assert.Contains("Writing parameter '_TYPES.OFFSET' with value '-8388609' to request stream failed.", String.Join(Environment.NewLine, lFrame.ErrorLog))
        IO.Directory.Delete(lPath, True)
    End Sub

    ''' <summary>
    ''' An upload requested through the runtime, as the frame requests it.
    ''' </summary>
    Private Function Upload() As Boolean
        ' Unlike UpDownload, this does not connect and goes through DataModelRequest, so callers
        ' connect beforehand.
        Return m_Dtm.DataModelRequest(Function(aModel) aModel.TriggerUpDownload(Guid.NewGuid().ToString(), String.Empty, False))
    End Function

    <Fact>
    Public Sub Upload_WhileOneRuns_IsRefused_TheRunningOneEndsWithItsValues_ThenAnotherRuns()
        Assert.True(Fdt.SetCommunication(m_Channel))
        m_Device.Values("_PARAMETER.UPPER_RANGE") = 250.5F
        Assert.True(Upload())

        ' Until Deliver the first upload is still running, so these are refused. After Deliver its
        ' value has arrived, and a new upload is accepted and takes the changed device value 7.5.
        Assert.False(Upload())
        Assert.False(Upload())
        m_Channel.Deliver()

        Assert.Equal(250.5F, m_Server.GetParameter("_PARAMETER.UPPER_RANGE").Value)
        m_Device.Values("_PARAMETER.UPPER_RANGE") = 7.5F
        Assert.True(Upload())
        m_Channel.Deliver()
        Assert.Equal(7.5F, m_Server.GetParameter("_PARAMETER.UPPER_RANGE").Value)
    End Sub

    <Theory>
    <InlineData(False, "CommError")>
    <InlineData(True, "CommErrorFdtTimeout")>
    Public Sub Upload_DeviceErrorOrTimeout_EndsInTheErrorStatusAndMessage(ByVal abSilent As Boolean, ByVal astrStatusKey As String)
        ' In MessageBox mode the upload's error reaches the frame as a dialog text, which is
        ' checked below.
        m_Context.FDTContainer.LogErrorsMode = CRTFdtContainerInterface.RTLogErrorsMode.MessageBox
        ' The device fails the request with status 16. Silent chooses between answering with that
        ' failure and not answering at all, which InlineData pairs with the CommError key and the
        ' CommErrorFdtTimeout key.
        m_Device.FailStatus = 16
        m_Device.Silent = abSilent
        m_Device.Values("_PARAMETER.PV") = 12.25F

        Assert.True(UpDownload(False))

        ' PV stays at 0.0 instead of taking the device's 12.25 and carries the status's error
        ' text, and no save is requested. The silent device is asked four times, the answering one
        ' once.
        Assert.Equal(0.0F, m_Server.GetParameter("_PARAMETER.PV").Value)
        Assert.Equal(m_Server.GetLanguageText(astrStatusKey), m_Server.GetParameter("_PARAMETER.PV").ErrorText)
        Assert.Contains(m_Context.GetRuntimeDictionaryMessage("comm_err_at_param_upload"), m_Frame.DialogTexts.Single())
        Assert.Equal(If(abSilent, 4, 1), m_Device.Requests.Count)
        Assert.Empty(m_Frame.SaveRequests)
    End Sub

    <Fact>
    Public Sub Abort_DuringUpload_MarksTheCommunicatorDisturbed()
        Assert.True(Fdt.SetCommunication(m_Channel))
        Assert.True(m_Context.DataModel.TriggerUpDownload(Guid.NewGuid().ToString(), String.Empty, False))

        ' The upload is aborted before Deliver, so no device value reaches the mirror and
        ' UPPER_RANGE still reads 100. The communicator is marked disturbed and its connection
        ' failed.
        m_Channel.Abort()

        Assert.True(m_Dtm.DataServer.Communicator.Disturbed)
        Assert.Equal(ConnectionStates.OnlineConnectionFailed, m_Dtm.DataServer.Communicator.CommState)
        Assert.Equal("100", m_Server.GetParameter("_PARAMETER.UPPER_RANGE").Value.ToString())
    End Sub

End Class
