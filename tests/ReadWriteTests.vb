Imports ExampleDeviceDtm
Imports MIDETRA.DTM.DeviceDTM.Business
Imports MIDETRA.DTM.FDT.Runtime
Imports Xunit

''' <summary>
''' The frame reads and writes chosen parameters and the device status, and works on datasets.
''' </summary>
Public Class ReadWriteTests

    ''' <summary>
    ''' The frame's listener: the progress and finish calls it got.
    ''' </summary>
    Public Class CProgress
        Implements IRTProgress

        ''' <summary>
        ''' Each callback is appended as one string in arrival order, so tests compare the whole
        ''' sequence with a single assertion.
        ''' </summary>
        Public ReadOnly Calls As New List(Of String)

        Public Sub OnProcessProgress(ByVal aInvokeId As String, ByVal aPercent As Short, ByVal aExtraData As Object) Implements IRTProgress.OnProcessProgress
            ' A read of two parameters yields "Progress R1 50" and then "Progress R1 100".
            Calls.Add("Progress " & aInvokeId & " " & aPercent)
        End Sub

        Public Sub OnProcessFinished(ByVal aInvokeId As String, ByVal aExtraData As Object) Implements IRTProgress.OnProcessFinished
            ' The extra data carries the run's result. The tests see "True" for a run that ended
            ' well and "False" for a cancelled or failed one.
            Calls.Add("Finished " & aInvokeId & " " & aExtraData.ToString())
        End Sub
    End Class

    Private Const Hart As String = "{036D1498-387B-11D4-86E1-00E0987270B9}"
    ''' <summary>
    ''' xUnit creates a new instance of the test class for each test, so every test gets its own
    ''' context, DTM, device, channel and progress record.
    ''' </summary>
    Private ReadOnly m_Context As New CDtmContext()
    Private ReadOnly m_Dtm As CExampleDtm
    Private ReadOnly m_Server As CDtmServer
    Private ReadOnly m_Device As New DeviceStandIn.CDevice(IO.Path.Combine(StartTests.InstallationPath, "XMLData", "DTMDataModel.xml"), 0)
    ''' <summary>
    ''' The channel holds the DTM's requests until Deliver is called, which lets tests act between a
    ''' trigger and the device's answer.
    ''' </summary>
    Private ReadOnly m_Channel As New FrameStandIn.CParentCommunication(m_Device, Hart)
    Private ReadOnly m_Progress As New CProgress()

    Public Sub New()
        Dim lInitialized As Boolean
        m_Dtm = StartTests.StartDtm(m_Context, New FrameStandIn.CFrame(), True, lInitialized)
        m_Server = CType(m_Dtm.DataServer, CDtmServer)
        ' Without SetCommunication, reads and writes have no channel to the device.
        Assert.True(CType(m_Dtm, Jigfdt.Fdt100.IDtm).SetCommunication(m_Channel))
        ' The device values differ from the DTM's defaults (100, byte 0, "Example message"), so
        ' each assertion can tell which side a value came from.
        m_Device.Values("_PARAMETER.UPPER_RANGE") = 250.5F
        m_Device.Values("_PARAMETER.TRANSFER_FUNCTION") = CByte(1)
        m_Device.Values("_PARAMETER.MESSAGE") = "From the device"
    End Sub

    Private Function Value(ByVal astrName As String) As Object
        ' Reads the main server's mirror, not a dataset created with CreateDataset.
        Return m_Server.GetParameter(astrName).Value
    End Function

    <Fact>
    Public Sub Read_TakesTheNamedParametersFromTheDevice_ReportsProgressAndFinish()
        ' Parameters are selected by name without the "_PARAMETER." prefix.
        Dim lList As IRTParameterList = m_Context.DataModel.GetParameterList(New String() {"UPPER_RANGE", "MESSAGE"})

        ' False asks for a read, and no audit text is given. The call returns before any device
        ' answer arrives.
        Assert.True(m_Context.DataModel.TriggerReadWrite("R1", lList, False, String.Empty, m_Progress))
        ' Only when the answers are delivered do the values, progress calls and finish call
        ' appear.
        m_Channel.Deliver()

        Assert.Equal(250.5F, Value("_PARAMETER.UPPER_RANGE"))
        Assert.Equal("From the device", Value("_PARAMETER.MESSAGE"))
        ' TRANSFER_FUNCTION was not selected, so it keeps its default 0 although the device holds
        ' 1.
        Assert.Equal(CByte(0), Value("_PARAMETER.TRANSFER_FUNCTION"))
        Assert.Equal(New String() {"Progress R1 50", "Progress R1 100", "Finished R1 True"}, m_Progress.Calls)
    End Sub

    <Fact>
    Public Sub Write_TheDeviceTakesTheNamedParameter_KeepsItsOthers_UnderTheCallersAuditText()
        ' A write sends the mirror's value, so it is changed first.
        m_Server.GetParameter("_PARAMETER.UPPER_RANGE").Value = 42.5F
        Dim lList As IRTParameterList = m_Context.DataModel.GetParameterList(New String() {"UPPER_RANGE"})

        Assert.True(m_Context.DataModel.TriggerReadWrite("W1", lList, True, "Range set by the frame", m_Progress))
        m_Channel.Deliver()

        ' The device takes the new range and keeps its own TRANSFER_FUNCTION of 1, which was not
        ' selected.
        Assert.Equal(42.5F, m_Device.Values("_PARAMETER.UPPER_RANGE"))
        Assert.Equal(CByte(1), m_Device.Values("_PARAMETER.TRANSFER_FUNCTION"))
        ' Byte at index 1 of each request the device received: the write goes out as two requests,
        ' in this order.
        Assert.Equal(New Byte() {15, 35}, m_Device.Requests.Select(Function(aRequest) aRequest(1)))
        ' The caller's audit text is recorded once, as a sequence text.
        Assert.Equal(New String() {"Range set by the frame"}, m_Context.AuditTrail.SequenceTexts)
        Assert.Equal("Finished W1 True", m_Progress.Calls.Last())
    End Sub

    <Fact>
    Public Sub Read_SelectingNothing_ReportsItsFinish_OnceTheFramesCallReturns()
        ' An unknown name gives a list that selects nothing.
        Dim lList As IRTParameterList = m_Context.DataModel.GetParameterList(New String() {"NO_SUCH_PARAMETER"})

        ' Through DataModelRequest, an empty run reports its finish with True once the call
        ' returns, without any Deliver and without sending a device request.
        Assert.True(m_Dtm.DataModelRequest(Function(aModel) aModel.TriggerReadWrite("R0", lList, False, String.Empty, m_Progress)))

        Assert.Equal(New String() {"Finished R0 True"}, m_Progress.Calls)
        Assert.Empty(m_Device.Requests)
    End Sub

    <Fact>
    Public Sub TriggerReadWrite_RefusesAnInvokeIdInUse_UntilItsRunEnds()
        Dim lList As IRTParameterList = m_Context.DataModel.GetParameterList(New String() {"MESSAGE"})
        Assert.True(m_Context.DataModel.TriggerReadWrite("R1", lList, False, String.Empty, m_Progress))

        ' While "R1" is still running, a second trigger with the same invoke id is refused, even
        ' as a write with another listener.
        Assert.False(m_Context.DataModel.TriggerReadWrite("R1", lList, True, String.Empty, New CProgress()))

        m_Channel.Deliver()
        ' After delivery ends the run, the id can be used again.
        Assert.True(m_Context.DataModel.TriggerReadWrite("R1", lList, False, String.Empty, m_Progress))
    End Sub

    <Fact>
    Public Sub CancelReadWrite_EndsTheRunNotOk_AndLeavesTheMirror()
        Dim lList As IRTParameterList = m_Context.DataModel.GetParameterList(New String() {"UPPER_RANGE"})
        Assert.True(m_Context.DataModel.TriggerReadWrite("R1", lList, False, String.Empty, m_Progress))

        ' Cancel before delivery: the run finishes with False, no progress is reported, and the
        ' mirror keeps its default 100.
        Assert.True(m_Context.DataModel.CancelReadWrite("R1", lList))
        m_Channel.Deliver()

        Assert.Equal(New String() {"Finished R1 False"}, m_Progress.Calls)
        Assert.Equal(100.0F, Value("_PARAMETER.UPPER_RANGE"))
        ' The run has already ended, so a second cancel of "R1" returns False.
        Assert.False(m_Context.DataModel.CancelReadWrite("R1", lList))
    End Sub

    <Fact>
    Public Sub Read_TheDeviceAnswersAnError_EndsTheRunNotOk()
        ' With a non-zero FailStatus, the device answers with an error, so the run finishes with
        ' False.
        m_Device.FailStatus = 16
        Assert.True(m_Context.DataModel.TriggerReadWrite("R1", m_Context.DataModel.GetParameterList(New String() {"UPPER_RANGE"}), False, String.Empty, m_Progress))
        m_Channel.Deliver()

        Assert.Equal("Finished R1 False", m_Progress.Calls.Last())
    End Sub

    <Fact>
    Public Sub ReadDeviceStatus_UpdatesTheStatusOnly()
        m_Device.Values("_MAIN.FDT_DEVICE_STATUS") = CByte(4)
        m_Device.Values("_PARAMETER.PV") = 12.25F

        ' Here the list is selected by the single name "DEVICE_STATUS".
        Assert.True(m_Context.DataModel.ReadDeviceStatus("S1", m_Context.DataModel.GetParameterList("DEVICE_STATUS"), m_Progress))
        m_Channel.Deliver()

        Assert.Equal(CByte(4), Value("_MAIN.FDT_DEVICE_STATUS"))
        ' ReadDeviceStatus updates only the status. PV stays 0 although the device holds 12.25.
        Assert.Equal(0.0F, Value("_PARAMETER.PV"))
        Assert.Equal("Finished S1 True", m_Progress.Calls.Last())
    End Sub

    <Fact>
    Public Sub Dataset_KeepsItsValuesApartFromTheMainServer()
        ' CreateDataset returns a Guid. Lists fetched with that id work on the dataset's own
        ' values instead of the main server's.
        Dim lId As Guid = m_Context.DataModel.CreateDataset()
        Dim lNames As String() = {"UPPER_RANGE", "MESSAGE"}

        Assert.True(m_Context.DataModel.TriggerReadWrite("D1", m_Context.DataModel.GetParameterList(lNames, lId), False, String.Empty, m_Progress))
        m_Channel.Deliver()
        CType(m_Context.DataModel.GetParameterList(lNames, lId).First(), CDtmParameter).Value = 7.5F

        Dim lDataset As IRTParameterList = m_Context.DataModel.GetParameterList(lNames, lId)
        Assert.Equal(7.5F, CType(lDataset.Lookup("UPPER_RANGE"), CDtmParameter).Value)
        Assert.Equal("From the device", CType(lDataset.Lookup("MESSAGE"), CDtmParameter).Value)
        ' The main server still has its defaults after the dataset was read and changed.
        Assert.Equal(100.0F, Value("_PARAMETER.UPPER_RANGE"))
        Assert.Equal("Example message", Value("_PARAMETER.MESSAGE"))
    End Sub

    <Fact>
    Public Sub FrameStatePrepared_SetsTheConfigOnTheDatasetsToo()
        ' GetDataServer belongs to the concrete CDtmDataModel and gives the dataset's own server.
        Dim lSubServer As CDtmServer = CType(m_Context.DataModel, CDtmDataModel).GetDataServer(m_Context.DataModel.CreateDataset())
        lSubServer.DtmMirror.SuppressValidation = True

        ' The Prepared state event sets the configuration on every dataset server as well, so the
        ' SuppressValidation set above is cleared.
        m_Dtm.DtmEvent(CRTDtmInterface.RTDtmEventType.FdtStateChanged, CRTDtmInterface.RTDtmFdtState.Prepared)

        Assert.False(lSubServer.DtmMirror.SuppressValidation)
    End Sub

End Class
