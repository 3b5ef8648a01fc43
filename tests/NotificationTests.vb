Imports ExampleDeviceDtm
Imports MIDETRA.DTM.DeviceDTM.Business
Imports MIDETRA.DTM.FDT.Runtime
Imports MIDETRA.DTM.GUI.Interface.Remoting
Imports Xunit
Imports EventType = MIDETRA.DTM.GUI.Interface.Remoting.IGUIObserver.GuiManEventType
Imports DtmEvent = MIDETRA.DTM.FDT.Runtime.CRTDtmInterface.RTDtmEventType

''' <summary>
''' The frame's notifications reach the GUIs registered with the data server.
''' </summary>
Public Class NotificationTests

    ''' <summary>
    ''' Checks how the example DTM turns the frame's DtmEvent notifications into events for the GUI
    ''' observers registered with its data server, and into frame requests such as saves. Each test
    ''' starts a fresh DTM and registers observer G1, in the enum's zero controlling context, before
    ''' anything is raised. As a result, Received(m_Gui) lists only what the test itself caused.
    ''' Received flattens an observer's events into space-separated Key or Key=Value items in
    ''' arrival order, so a whole sequence can be compared as one string.
    ''' </summary>
    Private Shared ReadOnly GuiContext As IGUIObserver.eControlingContext = CType(0, IGUIObserver.eControlingContext)

    Private ReadOnly m_Context As New CDtmContext()
    Private ReadOnly m_Frame As New FrameStandIn.CFrame()
    Private ReadOnly m_Dtm As CExampleDtm
    Private ReadOnly m_Server As IGUIDataServer
    Private ReadOnly m_Gui As New GuiStandIn.CGuiObserver("G1", "2")

    Public Sub New()
        Dim lInitialized As Boolean
        m_Dtm = StartTests.StartDtm(m_Context, m_Frame, True, lInitialized)
        Assert.True(lInitialized)
        ' The field keeps the interface view; tests cast it to CDtmServer only where they need
        ' more.
        m_Server = m_Dtm.DataServer
        Assert.True(m_Server.RegisterGuiObserver(GuiContext, m_Gui))
    End Sub

    Private Function UpperRange() As CDtmParameter
        Return CType(m_Dtm.DataServer, CDtmServer).GetParameter("_PARAMETER.UPPER_RANGE")
    End Function

    Private Function Received(ByVal aGui As GuiStandIn.CGuiObserver) As String
        ' Example: the events (CommunicationInProgress, True) and (gmeProcessTriggers, Nothing)
        ' give "CommunicationInProgress=True gmeProcessTriggers".
        Return String.Join(" ", aGui.Events.ConvertAll(Function(aEvent) aEvent.Key.ToString() & If(aEvent.Value Is Nothing, "", "=" & aEvent.Value.ToString())))
    End Function

    <Fact>
    Public Sub OverlappingTransfers_KeepCommunicationInProgressUntilTheLastEnds_AndSaveOnlyForTrue()
        m_Dtm.DtmEvent(DtmEvent.ComPlugInUploadNotify)
        m_Dtm.DtmEvent(DtmEvent.ComPlugInDownloadNotify)
        m_Dtm.DtmEvent(DtmEvent.ComPlugInUploadFinishedNotify, True)
        m_Dtm.DtmEvent(DtmEvent.ComPlugInDownloadFinishedNotify, False)
        m_Dtm.DtmEvent(DtmEvent.ComPlugInUploadFinishedNotify, False)

        ' Traced: each start gives CommunicationInProgress=True. The first upload end still has
        ' the download open, so it gives True before DataUpload=True. The download end closes the
        ' last open transfer and gives False. The extra upload end also gives False. Only the end
        ' sent with True asks the frame to save Tag1.
        Assert.Equal("CommunicationInProgress=True CommunicationInProgress=True CommunicationInProgress=True DataUpload=True " &
                     "CommunicationInProgress=False DataDownload=False CommunicationInProgress=False DataUpload=False", Received(m_Gui))
        Assert.Equal(New String() {"Tag1"}, m_Frame.SaveRequests.ToArray())
    End Sub

    <Fact>
    Public Sub DataSentFalse_RestoresTheFramesChangesAndClearsTheKey()
        m_Dtm.DtmEvent(DtmEvent.UIHandlerApplicationCreated)
        UpperRange().Value = 200.0F
        ' The value changed after ApplicationCreated is rolled back to its earlier 100 when
        ' DataSent arrives with False.
        Assert.Equal(200.0F, CSng(UpperRange().Value))

        m_Dtm.DtmEvent(DtmEvent.UIHandlerApplicationDataSentNotify, False)

        Assert.Equal(100.0F, CSng(UpperRange().Value))
        ' On rollback the client key is emptied and no save is requested.
        Assert.Equal(String.Empty, CType(m_Dtm.DataServer, CDtmServer).DtmServerContext.ClientKey)
        Assert.Empty(m_Frame.SaveRequests)
        ' The update trigger that the registration made heard the change.
        Assert.Equal("gmeProcessTriggers", Received(m_Gui))
    End Sub

    <Fact>
    Public Sub DataSentTrue_KeepsTheChanges_FloatingCheckWhileInvalidThenReady_DirtyAndSaved()
        m_Dtm.DtmEvent(DtmEvent.UIHandlerApplicationCreated)
        UpperRange().Value = 2000.0F
        m_Dtm.DtmEvent(DtmEvent.UIHandlerApplicationDataSentNotify, True)

        ' With 2000 accepted the data set ends in FloatingCheck, while 500 below ends in Ready, so
        ' the accepted value decides the state.
        Assert.Equal(CRTDtmDataState.RTDtmDataSetState.FloatingCheck, m_Context.DtmDataState.DataSetState)
        Assert.Equal(IRTPersist.RTDataPersistState.IsDirty, m_Context.DtmDataState.DataPersistState)
        Assert.Equal(String.Empty, CType(m_Dtm.DataServer, CDtmServer).DtmServerContext.ClientKey)

        ' The history was cleared: a later False sent by the frame restores nothing of it.
        m_Dtm.DtmEvent(DtmEvent.UIHandlerApplicationCreated)
        m_Dtm.DtmEvent(DtmEvent.UIHandlerApplicationDataSentNotify, False)
        ' The frame's second False finds nothing to restore, so 2000 stays.
        Assert.Equal(2000.0F, CSng(UpperRange().Value))

        m_Dtm.DtmEvent(DtmEvent.UIHandlerApplicationCreated)
        UpperRange().Value = 500.0F
        ' Called without a flag it acts like the True case here: the value stays, the state
        ' becomes Ready and a second save of Tag1 is requested.
        m_Dtm.DtmEvent(DtmEvent.UIHandlerApplicationDataSentNotify)
        Assert.Equal(CRTDtmDataState.RTDtmDataSetState.Ready, m_Context.DtmDataState.DataSetState)
        Assert.Equal(New String() {"Tag1", "Tag1"}, m_Frame.SaveRequests.ToArray())
    End Sub

    <Fact>
    Public Sub ApplicationFailed_QueuesEveryGuisInvokeIdAndTellsThem()
        Dim lSecond As New GuiStandIn.CGuiObserver("G2", "4")
        Assert.True(m_Server.RegisterGuiObserver(GuiContext, lSecond))

        m_Dtm.DtmEvent(DtmEvent.UIHandlerApplicationFailedNotify)

        ' Each registered GUI adds one task named by its id; sorting removes any dependence on
        ' registration order.
        Dim lTasks As List(Of String) = m_Context.FDTContainer.AppClosedTasks.Tasks
        lTasks.Sort()
        Assert.Equal(New String() {"G1", "G2"}, lTasks.ToArray())
        Assert.Equal("ApplicationFailed", Received(m_Gui))
        Assert.Equal("ApplicationFailed", Received(lSecond))
    End Sub

    <Fact>
    Public Sub PrepareToDelete_RefusedWhileAGuiIsRegistered_AllowedAfterDeregistering()
        Dim lFdtDtm As Jigfdt.Fdt100.IDtm = m_Dtm
        ' The delete is refused while G1 from the constructor is still registered.
        Assert.False(lFdtDtm.PrepareToDelete())

        Assert.True(m_Server.DeregisterGuiObserver(GuiContext, m_Gui))
        ' A second deregistration returns False, so the count drops only once and reaches zero.
        Assert.False(m_Server.DeregisterGuiObserver(GuiContext, m_Gui))
        Assert.Equal(0, m_Server.RegisteredGuiCount)
        Assert.True(lFdtDtm.PrepareToDelete())
    End Sub

    <Fact>
    Public Sub EmulatorContext_RegistersOnlyTheUpdateTrigger()
        Dim lEmulator As New GuiStandIn.CGuiObserver("E1", "2")
        Assert.True(m_Server.RegisterGuiObserver(IGUIObserver.eControlingContext.bcEmu, lEmulator))
        ' The emulator-context registration returns True, yet RegisteredGuiCount stays at 1, so
        ' only G1 counts as a GUI.
        Assert.Equal(1, m_Server.RegisteredGuiCount)

        UpperRange().Value = 300.0F
        m_Dtm.DtmEvent(DtmEvent.rtPollingNotify)

        ' Traced: the parameter change reaches both observers as gmeProcessTriggers, and the
        ' polling notification adds CommunicationOnline for G1 only.
        Assert.Equal("gmeProcessTriggers", Received(lEmulator))
        Assert.Equal("gmeProcessTriggers CommunicationOnline", Received(m_Gui))
    End Sub

    <Fact>
    Public Sub FrameStateAndConfigurationNotifications_ReachTheGuis()
        m_Dtm.DtmEvent(DtmEvent.FdtStateChanged, CRTDtmInterface.RTDtmFdtState.Prepared)
        m_Dtm.DtmEvent(DtmEvent.FdtConfigurationLoaded)
        m_Dtm.DtmEvent(DtmEvent.ConfigurationLoaded)
        m_Dtm.DtmEvent(DtmEvent.rtOfflineNotify)
        m_Dtm.DtmEvent(DtmEvent.rtNetworkBrowsingNotify)

        Assert.Equal(CRTDtmInterface.RTDtmFdtState.Prepared, m_Dtm.FdtState)
        ' FdtStateChanged only updates FdtState and raises no GUI event; the other four
        ' notifications each give one event, in order.
        Assert.Equal("FdtConfigurationLoaded ConfigurationLoaded CommunicationOffline CommunicationNetwork", Received(m_Gui))
    End Sub

    <Fact>
    Public Sub BackDefault_TheLastGuiAlsoGoesBack()
        Assert.True(CType(m_Server, CDtmServer).GUIEvent(EventType.gmeBackDefault, "1"))
        ' One gmeBackDefault with "1" reaches G1, the only registered GUI, as itself followed by
        ' gmeBack with the same value.
        Assert.Equal("gmeBackDefault=1 gmeBack=1", Received(m_Gui))
    End Sub

End Class
