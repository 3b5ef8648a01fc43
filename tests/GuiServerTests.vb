Imports ExampleDeviceDtm
Imports MIDETRA.DTM.DeviceDTM.Business
Imports MIDETRA.DTM.FDT.Runtime
Imports MIDETRA.DTM.GUI.Interface.Remoting
Imports Xunit

''' <summary>
''' The data server's side of a GUI in its own domain on the example DTM
''' (closing, device state, registration, property stores, sub-servers, remoting root).
''' </summary>
Public Class GuiServerTests

    Private Shared ReadOnly GuiContext As IGUIObserver.eControlingContext = CType(0, IGUIObserver.eControlingContext)

    Private ReadOnly m_Context As New CDtmContext()
    Private ReadOnly m_Frame As New FrameStandIn.CFrame()
    Private ReadOnly m_Dtm As CExampleDtm
    Private ReadOnly m_Gui As GuiStandIn.CGui

    ''' <summary>
    ''' The example DTM started behind the check, and a GUI in its own domain connected to it.
    ''' </summary>
    Public Sub New()
        Dim lInitialized As Boolean
        ' The start reports success through the ByRef flag, which is asserted at once so that a
        ' failed start stops the test here.
        m_Dtm = StartTests.StartDtm(m_Context, m_Frame, True, lInitialized)
        Assert.True(lInitialized)
        m_Gui = GuiStandIn.CGui.CreateInNewDomain()
        m_Gui.Connect(m_Dtm.MarshalRemotingRoot())
    End Sub

    ''' <summary>
    ''' The call of the example's online function Observe (4).
    ''' </summary>
    Private Function ObserveCall() As String
        ' Function id 4 is turned, with the context, into the XML call string that
        ' FunctionDataServer expects.
        Return New CDtmFunctionCall(m_Context, 4).CreateXML(m_Context)
    End Function

    Private Function Server() As CDtmServer
        Return CType(m_Dtm.DataServer, CDtmServer)
    End Function

    <Fact>
    Public Sub OnTerminateGUI_OfAnOnlineFunction_StopsItsSubServerAndItsCyclicRead_AndTellsTheFrame()
        Dim lDevice As New DeviceStandIn.CDevice(IO.Path.Combine(StartTests.InstallationPath, "XMLData", "DTMDataModel.xml"), 0)
        Dim lChannel As New FrameStandIn.CParentCommunication(lDevice, "{036D1498-387B-11D4-86E1-00E0987270B9}")
        Assert.True(CType(m_Dtm, Jigfdt.Fdt100.IDtm).SetCommunication(lChannel))
        Dim lServer As IGUIDataServer = m_Gui.FunctionDataServer(ObserveCall())
        Assert.Single(Server().GetSubServers())
        ' The cyclic read is registered under the GUI id G4, the same id OnTerminateGUI receives
        ' later.
        Assert.True(lServer.Mirror.CyclicRefreshGroupParameter(120, "G4", "4", String.Empty, False))
        lChannel.Deliver()
        Dim lWatch As Diagnostics.Stopwatch = Diagnostics.Stopwatch.StartNew()
        ' Waits up to 5 seconds for CommTxWaiting so that the cyclic read is running before it is
        ' stopped; on timeout the loop ends and the test goes on.
        While m_Context.Communicator.CommState <> CRTCommunicator.RTCommunicatorCommState.CommTxWaiting AndAlso lWatch.ElapsedMilliseconds < 5000
            Threading.Thread.Sleep(10)
        End While

        Assert.True(lServer.OnTerminateGUI(False, "G4"))
        lChannel.Deliver()
        ' The count is taken after the pending request has been delivered; 400 ms later it must be
        ' unchanged, which a read still cycling would break.
        Dim lnRequests As Integer = lDevice.Requests.Count
        Threading.Thread.Sleep(400)
        lChannel.Deliver()
        Assert.Equal(lnRequests, lDevice.Requests.Count)
        Assert.Empty(Server().GetSubServers())
        Assert.Equal(New String() {"G4"}, m_Frame.ClosedControls.ToArray())
    End Sub

    <Fact>
    Public Sub DeviceState_IsTheDeviceStatusTheMirrorHolds()
        ' The GUI side reads the current value of _MAIN.FDT_DEVICE_STATUS across the domain: 0 at
        ' start, then 5 once the server sets it.
        Assert.Equal(0, m_Gui.DataServer.DeviceState)
        Server().GetParameter("_MAIN.FDT_DEVICE_STATUS").Value = 5
        Assert.Equal(5, m_Gui.DataServer.DeviceState)
    End Sub

    <Fact>
    Public Sub RegisterGuiObserver_Twice_RefusedAndHeardOnce_NotAfterDeregistering()
        Dim lObserver As GuiStandIn.CGuiObserver = m_Gui.RegisterObserver("G1", "2")
        ' A second registration of the same observer returns False, and the single event after one
        ' change shows it was not added twice.
        Assert.False(m_Gui.DataServer.RegisterGuiObserver(GuiContext, lObserver))
        Server().GetParameter("_PARAMETER.UPPER_RANGE").Value = 200.0F
        Assert.Single(lObserver.Events)

        Assert.True(m_Gui.DataServer.DeregisterGuiObserver(GuiContext, lObserver))
        Server().GetParameter("_PARAMETER.UPPER_RANGE").Value = 300.0F
        Assert.Single(lObserver.Events)
    End Sub

    <Fact>
    Public Sub PersistentPropertyStore_ComesBackInANewInstance()
        CType(Server().DtmMirror.Environment, CDtmAppEnvironment).GetPropertyStore("Units", True).Data("Unit") = "psi"
        Dim lBag As New Hashtable()
        Assert.True(CType(m_Dtm, Jigfdt.Fdt100.IDtm).Save(lBag))

        ' A second instance with its own context shows that the store travels inside the saved
        ' bag.
        Dim lLoaded As New CExampleDtm(New CDtmContext(), StartTests.InstallationPath, True)
        Dim lFdtDtm As Jigfdt.Fdt100.IDtm = lLoaded
        Assert.True(lFdtDtm.Environment("Tag2", New FrameStandIn.CFrame()))
        Assert.True(lFdtDtm.Load(lBag))
        Dim lEnvironment As CDtmAppEnvironment = CType(CType(lLoaded.DataServer, CDtmServer).DtmMirror.Environment, CDtmAppEnvironment)
        Assert.Equal("psi", lEnvironment.GetPropertyStore("Units", True).Data("Unit"))
    End Sub

    <Fact>
    Public Sub LoadDataFromFile_BringsARunningSubServerUpToDate()
        Server().GetParameter("_PARAMETER.UPPER_RANGE").Value = 250.0F
        Assert.Equal(CRTFunctionMan.InvokeFunctionResult.Processing, m_Context.FunctionMan.InvokeFunction("Save1", "SaveDataToFile", 6))
        Server().GetParameter("_PARAMETER.UPPER_RANGE").Value = 10.0F
        ' The sub-server is created after the change to 10, so it starts from 10, not from the
        ' saved 250.
        m_Gui.FunctionDataServer(ObserveCall())
        Dim lSubServer As CDtmServer = CType(Server().GetSubServers()(0), CDtmServer)
        Assert.Equal(10.0F, CSng(lSubServer.GetParameter("_PARAMETER.UPPER_RANGE").Value))

        Assert.Equal(CRTFunctionMan.InvokeFunctionResult.Processing, m_Context.FunctionMan.InvokeFunction("Load1", "LoadDataFromFile", 5))
        ' Loading the file also refreshes the running sub-server, and this is already visible when
        ' InvokeFunction reports Processing.
        Assert.Equal(250.0F, CSng(lSubServer.GetParameter("_PARAMETER.UPPER_RANGE").Value))
    End Sub

    <Fact>
    Public Sub SubServer_ShowsTheDataSetStateOfItsOwnCopy()
        Server().DtmServerContext.DtmDataState.DataSetState = CRTDtmDataState.RTDtmDataSetState.DataVerifiedWaiting
        Dim lServer As MIDETRA.DTM.Remoting.CRemoteStub = CType(m_Gui.FunctionDataServer(ObserveCall()), MIDETRA.DTM.Remoting.CRemoteStub)
        Server().DtmServerContext.DtmDataState.DataSetState = CRTDtmDataState.RTDtmDataSetState.DataChangedSinceDownload

        ' The state was changed on the main server after the sub-server was made, yet the
        ' sub-server still reports DataVerifiedWaiting because it keeps its own copy.
        Assert.Equal(InstanceDataSetStates.DataVerifiedWaiting, CType(lServer.CreateStub(GetType(IGUIDataState)), IGUIDataState).InstanceDataSetState)
    End Sub

    <Fact>
    Public Sub OriginalDataServer_ReadFromTheGui_IsTheDataServerItself()
        Assert.Same(m_Dtm.DataServer, m_Gui.OriginalDataServer)
    End Sub

    <Fact>
    Public Sub AboutDialog_ShowsNameVendorAndVersionInTheFramesDialog()
        m_Gui.AboutDialog()
        ' Name, vendor and version each take one line of the most recent dialog text.
        Assert.Equal("Example Device DTM" & Environment.NewLine & "Example Devices" & Environment.NewLine & "1.0.0", m_Frame.DialogTexts.Last())
    End Sub

End Class
