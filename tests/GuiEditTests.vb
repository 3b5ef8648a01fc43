Imports ExampleDeviceDtm
Imports MIDETRA.DTM.DeviceDTM.Business
Imports MIDETRA.DTM.GUI.Interface.Remoting
Imports MIDETRA.DTM.Model.DataBinding
Imports Xunit

''' <summary>
''' A GUI in its own application domain edits, records, locks and watches the
''' example DTM's data set through the stubs; the environment and its property stores.
''' </summary>
Public Class GuiEditTests

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test gets its own frame, context, DTM
    ''' and GUI.
    ''' </summary>
    Private ReadOnly m_Frame As New FrameStandIn.CFrame()
    Private ReadOnly m_Context As New CDtmContext()
    Private ReadOnly m_Dtm As CExampleDtm
    Private ReadOnly m_Gui As GuiStandIn.CGui

    Public Sub New()
        ' m_Gui is ReadOnly and is filled through the ByRef parameter here, while still in the
        ' constructor.
        m_Dtm = StartDtmWithGui(m_Context, m_Gui)
    End Sub

    Private Function StartDtmWithGui(ByVal aContext As CDtmContext, ByRef aGui As GuiStandIn.CGui) As CExampleDtm
        Dim lInitialized As Boolean
        ' Every DTM started here, including the second one in the lock test, uses the one m_Frame,
        ' so dialogs and logs of both end up in the same frame.
        Dim lDtm As CExampleDtm = StartTests.StartDtm(aContext, m_Frame, True, lInitialized)
        Assert.True(lInitialized)
        ' The GUI lives in a new application domain and connects to the DTM's marshalled remoting
        ' root, so each GUI call crosses the domain boundary.
        aGui = GuiStandIn.CGui.CreateInNewDomain()
        aGui.Connect(lDtm.MarshalRemotingRoot())
        Return lDtm
    End Function

    Private ReadOnly Property Server As CDtmServer
        Get
            ' The cast throws if DataServer is not a CDtmServer.
            Return CType(m_Dtm.DataServer, CDtmServer)
        End Get
    End Property

    <Fact>
    Public Sub Edit_InRangeIsTakenAsModified_OutOfRangeIsRefusedAndShowsItsError()
        ' "G1" names the editing GUI. 250 lies within the range, whose maximum is 1000, so it is
        ' taken and shown as Modified with unit bar.
        Assert.True(m_Gui.Edit("G1", "_PARAMETER.UPPER_RANGE", "250"))
        Dim lShown As Hashtable = m_Gui.ShowParameter("_PARAMETER.UPPER_RANGE")
        Assert.Equal("250", lShown("Value"))
        Assert.Equal(ParameterState.Modified, lShown("State"))
        Assert.Equal("bar", lShown("Unit"))
        Assert.Equal(New String() {"1000"}, lShown("RangeMaxValues"))

        ' 5000 exceeds the maximum of 1000 and is refused: the shown value stays 250 while the
        ' state becomes Invalid and the error text names 5000.
        Assert.False(m_Gui.Edit("G1", "_PARAMETER.UPPER_RANGE", "5000"))
        lShown = m_Gui.ShowParameter("_PARAMETER.UPPER_RANGE")
        Assert.Equal("250", lShown("Value"))
        Assert.Equal(ParameterState.Invalid, lShown("State"))
        Assert.Contains("5000", CStr(lShown("StateErrorText")))

        ' A later valid edit clears the error text again.
        Assert.True(m_Gui.Edit("G1", "_PARAMETER.UPPER_RANGE", "-3.5"))
        Assert.Equal(String.Empty, m_Gui.ShowParameter("_PARAMETER.UPPER_RANGE")("StateErrorText"))
    End Sub

    <Fact>
    Public Sub Edit_Enumeration_TakesADisplayName_RefusesAValueOutsideTheList()
        Assert.Equal(New String() {"Linear", "Square root"}, m_Gui.ShowParameter("_PARAMETER.TRANSFER_FUNCTION")("ValueList"))
        ' Edits take the display name; the second entry of the list, Square root, is stored as
        ' byte 1.
        Assert.True(m_Gui.Edit("G1", "_PARAMETER.TRANSFER_FUNCTION", "Square root"))
        Assert.Equal(CByte(1), Server.GetParameter("_PARAMETER.TRANSFER_FUNCTION").Value)

        ' Neither the raw number 7 nor an unknown name is taken; the value stays Square root and
        ' the state turns Invalid.
        Assert.False(m_Gui.Edit("G1", "_PARAMETER.TRANSFER_FUNCTION", "7"))
        Assert.False(m_Gui.Edit("G1", "_PARAMETER.TRANSFER_FUNCTION", "Cubic"))
        Dim lShown As Hashtable = m_Gui.ShowParameter("_PARAMETER.TRANSFER_FUNCTION")
        Assert.Equal("Square root", lShown("Value"))
        Assert.Equal(ParameterState.Invalid, lShown("State"))
    End Sub

    <Fact>
    Public Sub StopRecording_AuditsEachValueTheGuiChanged_RestoreRecordedPutsValuesBack()
        m_Gui.Edit("G1", "_PARAMETER.UPPER_RANGE", "250")
        m_Gui.Edit("G1", "_PARAMETER.UPPER_RANGE", "300")
        m_Gui.Edit("G1", "_PARAMETER.MESSAGE", "Hello")
        Assert.True(m_Gui.Mirror.IsDatasetModifiedByGui("G1", "2"))
        ' The count is taken before StopRecording so that only the events it adds are compared.
        Dim lnEdits As Integer = m_Context.AuditTrail.Events.Count
        m_Gui.Mirror.StopRecording("G1")

        ' Trace: UPPER_RANGE was edited twice, 100 to 250 to 300, yet yields one event from the
        ' first old value to the last new one; MESSAGE yields one event.
        Assert.Equal(New String() {"UPPER_RANGE:100->300", "MESSAGE:Example message->Hello"}, AuditEvents().Skip(lnEdits))
        ' Stopping the recording clears the GUI's modified mark for group 2.
        Assert.False(m_Gui.Mirror.IsDatasetModifiedByGui("G1", "2"))

        m_Gui.Edit("G2", "_PARAMETER.UPPER_RANGE", "400")
        ' RestoreRecorded puts back 300, the value before G2 edited, and the following stop adds
        ' no audit event.
        m_Gui.Mirror.RestoreRecorded("G2")
        Assert.Equal("300", m_Gui.ShowParameter("_PARAMETER.UPPER_RANGE")("Value"))
        lnEdits = m_Context.AuditTrail.Events.Count
        m_Gui.Mirror.StopRecording("G2")
        Assert.Equal(lnEdits, m_Context.AuditTrail.Events.Count)
    End Sub

    Private Function AuditEvents() As String()
        ' Formats each event as "Name:Old->New"; Cast throws InvalidCastException if the trail
        ' holds an event of another type.
        Return m_Context.AuditTrail.Events.Cast(Of MIDETRA.DTM.FDT.Runtime.CRTAuditTrail.CRTAuditTrailVariableEvent)().Select(Function(e) e.Name & ":" & e.OldValue & "->" & e.NewValue).ToArray()
    End Function

    <Fact>
    Public Sub Change_ByAGuiOrTheFrame_IsAuditedWithOldAndNewValue_AnUnchangedValueIsNot()
        m_Gui.Edit("G1", "_PARAMETER.UPPER_RANGE", "250")
        ' Repeating 250 changes nothing, so it adds no event.
        m_Gui.Edit("G1", "_PARAMETER.UPPER_RANGE", "250")
        m_Dtm.DtmEvent(MIDETRA.DTM.FDT.Runtime.CRTDtmInterface.RTDtmEventType.UIHandlerApplicationCreated, Nothing)
        ' This change comes from the runtime parameter list rather than a GUI and is still audited
        ' with its old and new value.
        CType(m_Context.DataModel.GetParameterList("_PARAMETER").Lookup("MESSAGE"), MIDETRA.DTM.FDT.Runtime.IRTParameter2).Value = "From the frame"

        Assert.Equal(New String() {"UPPER_RANGE:100->250", "MESSAGE:Example message->From the frame"}, AuditEvents())
    End Sub

    <Fact>
    Public Sub EditThroughAGroup_ProtectsItsParameters_TheGroupShowsModifiedThenInvalid_PersistentValueUntilStored()
        ' Editing group 2 marks its parameters, Message among them, as protected until EditNode is
        ' called with False.
        Assert.True(m_Gui.EditNode("G1", "2", True))
        Assert.True(CBool(m_Gui.ShowParameter("_PARAMETER.MESSAGE")("ProtectedByEdit")))
        Dim lBefore As Date = Date.UtcNow
        Assert.True(m_Gui.Edit("G1", "_PARAMETER.UPPER_RANGE", "250"))
        ' The time stamp of an accepted edit lies between the moments before and after it, in UTC.
        Assert.InRange(CDate(m_Gui.ShowParameter("_PARAMETER.UPPER_RANGE")("TimeStamp")), lBefore, Date.UtcNow)
        Dim lNode As Hashtable = m_Gui.ShowNode("GetGroup", "2")
        Assert.Equal(ParameterState.Modified, lNode("State"))
        ' Item 2 of group 2 is the upper range: its Value is already 250 while its PersistentValue
        ' is still 100.
        Dim lRange As Hashtable = CType(lNode("Items"), Hashtable())(2)
        Assert.Equal("250", lRange("Value"))
        Assert.Equal("100", lRange("PersistentValue"))
        Assert.True(m_Gui.EditNode("G1", "2", False))
        Assert.False(CBool(m_Gui.ShowParameter("_PARAMETER.MESSAGE")("ProtectedByEdit")))

        ' One refused value is enough to turn the group state Invalid.
        Assert.False(m_Gui.Edit("G1", "_PARAMETER.UPPER_RANGE", "5000"))
        Assert.Equal(ParameterState.Invalid, m_Gui.ShowNode("GetGroup", "2")("State"))
        m_Gui.Mirror.StopRecording("G1")
        ' After StopRecording the persistent value is the last accepted 250, not the refused 5000.
        Assert.Equal("250", CType(m_Gui.ShowNode("GetGroup", "2")("Items"), Hashtable())(2)("PersistentValue"))
    End Sub

    <Fact>
    Public Sub UpdateDataSetModified_MarksTheDataSetModified_GuisHearClientDataSetChanged()
        Dim lObserver As GuiStandIn.CGuiObserver = m_Gui.RegisterObserver("G1", "2")
        m_Gui.Edit("G1", "_PARAMETER.MESSAGE", "Hello")
        ' Marks the data set modified: persist state Modified, data set PartialValid, and the
        ' observers of group 2 hear ClientDataSetChanged.
        m_Gui.Mirror.UpdateDataSetModified("2")

        Assert.Equal(MIDETRA.DTM.FDT.Runtime.IRTPersist.RTDataPersistState.Modified, m_Context.DtmDataState.DataPersistState)
        Assert.Equal(MIDETRA.DTM.FDT.Runtime.CRTDtmDataState.RTDtmDataSetState.PartialValid, m_Context.DtmDataState.DataSetState)
        Assert.Contains(IGUIObserver.GuiManEventType.GuiManEventClientDataSetChanged, lObserver.Events.Select(Function(e) e.Key))

        ' A data-set state set on the runtime side is shown to the GUI as the matching
        ' InstanceDataSetStates value.
        Server.DtmServerContext.DtmDataState.DataSetState = MIDETRA.DTM.FDT.Runtime.CRTDtmDataState.RTDtmDataSetState.DataChangedSinceDownload
        Assert.Equal(InstanceDataSetStates.DataChangedSinceDownload, CType(m_Gui.Part(GetType(IGUIDataState)), IGUIDataState).InstanceDataSetState)
    End Sub

    <Fact>
    Public Sub IsDeviceDataSource_OnceTheDevicesDataAreLoaded()
        Assert.False(m_Gui.DataServer.IsDeviceDataSource())
        ' Once ParameterLoadedFromDevice is set, both the data source state and IsDeviceDataSource
        ' report device data.
        Server.ParameterLoadedFromDevice = True
        Assert.Equal(DataSourceStates.NoExtParamsWithDeviceData, CType(m_Gui.Part(GetType(IGUIDataState)), IGUIDataState).DataSourceState)
        Assert.True(m_Gui.DataServer.IsDeviceDataSource())
    End Sub

    <Fact>
    Public Sub LockData_HeldByOneGui_IsForeignToTheGuiOfAnotherInstance_UntilUnlocked()
        Dim lOtherGui As GuiStandIn.CGui = Nothing
        ' A second DTM with its own context and GUI; it shares m_Frame with the first.
        StartDtmWithGui(New CDtmContext(), lOtherGui)
        Dim lMine As IGUIDataState = CType(m_Gui.Part(GetType(IGUIDataState)), IGUIDataState)
        Dim lOther As IGUIDataState = CType(lOtherGui.Part(GetType(IGUIDataState)), IGUIDataState)

        ' While one GUI holds the lock, the other sees it as foreign and can neither lock nor
        ' unlock.
        Assert.True(lMine.LockData(""))
        Assert.False(lMine.IsForeignLocked)
        Assert.True(lOther.IsForeignLocked)
        Assert.Equal(DataSourceStates.NoExtParamsWithoutDeviceDataForeignLocked, lOther.DataSourceState)
        Assert.False(lOther.LockData(""))
        Assert.False(lOther.UnlockData(""))

        ' After the owner unlocks, the other GUI can lock.
        Assert.True(lMine.UnlockData(""))
        Assert.False(lOther.IsForeignLocked)
        Assert.True(lOther.LockData(""))
    End Sub

    <Fact>
    Public Sub Communicator_Offline_ShowsDisconnected_AndDropsADisturbance()
        Dim lCommunicator As IGUICommunicator = CType(m_Gui.Part(GetType(IGUICommunicator)), IGUICommunicator)
        ' Without SetCommunication the communicator reports OnlineDisconnected, nothing in
        ' progress and no FDT communication.
        Assert.Equal(ConnectionStates.OnlineDisconnected, lCommunicator.CommState)
        Assert.Equal(CommunicationInProgressStates.NoCommunicationInProgress, lCommunicator.CommunicationInProgressState)
        Assert.False(lCommunicator.IsFdtCommunication)
        ' While offline, a disturbance is not kept.
        lCommunicator.SetDisturbed(True)
        Assert.False(lCommunicator.Disturbed)
    End Sub

    <Fact>
    Public Sub Environment_ConfigValuesAndMessagesGoThroughTheFrame()
        Dim lEnvironment As IGUIAppEnvironment = CType(m_Gui.Part(GetType(IGUIAppEnvironment)), IGUIAppEnvironment)
        ' Config values are read through the frame: with default 0 the timeout answers 30, with
        ' Nothing it answers Nothing, and an unknown key answers its default.
        Assert.Equal(30, lEnvironment.GetConfigValue("FDT.CommunicationTimeout", 0))
        Assert.Null(lEnvironment.GetConfigValue("FDT.CommunicationTimeout", Nothing))
        Assert.Equal("x", lEnvironment.GetConfigValue("FDT.NoSuchEntry", "x"))
        ' ApplicationPath may end with a directory separator, so it is trimmed before the compare.
        Assert.Equal(StartTests.InstallationPath, lEnvironment.ApplicationPath.TrimEnd(IO.Path.DirectorySeparatorChar))
        Assert.EndsWith("(Tag1)", lEnvironment.AppropriateGuiLabel)

        m_Frame.AnswersCancel = True
        ' With AnswersCancel set, a question answers "Cancel" and its text is kept in the frame's
        ' dialog texts.
        Assert.Equal("Cancel", m_Gui.Ask("Sure?"))
        Assert.Contains("Sure?", m_Frame.DialogTexts)
        lEnvironment.LogErrorMessage("Broken")
        Assert.Contains("Broken", m_Frame.ErrorLog)
        ' Private dialogs stay disabled until the frame enables them through the FDT interface.
        Assert.False(lEnvironment.PrivateDialogEnabled)
        Assert.True(CType(m_Dtm, Jigfdt.Fdt100.IDtm).PrivateDialogEnabled(True))
        Assert.True(lEnvironment.PrivateDialogEnabled)
    End Sub

    ''' <summary>
    ''' A field initializer, so the device exists before the constructor body runs.
    ''' </summary>
    Private ReadOnly m_Device As New DeviceStandIn.CDevice(IO.Path.Combine(StartTests.InstallationPath, "XMLData", "DTMDataModel.xml"), 0)

    ''' <summary>
    ''' The frame sets the parent's channel to the device.
    ''' </summary>
    Private Function Online() As FrameStandIn.CParentCommunication
        ' Each call builds a new channel on the same m_Device; a refused SetCommunication fails
        ' the test here.
        Dim lChannel As New FrameStandIn.CParentCommunication(m_Device, "{036D1498-387B-11D4-86E1-00E0987270B9}")
        Assert.True(CType(m_Dtm, Jigfdt.Fdt100.IDtm).SetCommunication(lChannel))
        Return lChannel
    End Function

    Private Shared Function Events(ByVal aObserver As GuiStandIn.CGuiObserver, ByVal aEvent As IGUIObserver.GuiManEventType) As Object()
        ' Returns the payloads of one event type in the order they arrived.
        Return aObserver.Events.Where(Function(aPair) aPair.Key = aEvent).Select(Function(aPair) aPair.Value).ToArray()
    End Function

    <Fact>
    Public Sub WriteGroupParameter_PutsTheEditedValuesIntoTheDevice_RefusedWhileOneIsInvalid()
        Dim lChannel As FrameStandIn.CParentCommunication = Online()
        Dim lObserver As GuiStandIn.CGuiObserver = m_Gui.RegisterObserver("G1", "2")
        m_Gui.Edit("G1", "_PARAMETER.UPPER_RANGE", "250")
        m_Gui.Edit("G1", "_PARAMETER.MESSAGE", "Hello")

        ' The values reach the device only after Deliver; the observer then hears one
        ' DoneWriteGroupParameter with "G1" and True.
        Assert.True(m_Gui.Mirror.WriteGroupParameter("G1", "2", String.Empty, False))
        lChannel.Deliver()
        Assert.Equal(250.0F, m_Device.Values("_PARAMETER.UPPER_RANGE"))
        Assert.Equal("Hello", m_Device.Values("_PARAMETER.MESSAGE"))
        Assert.Equal(New Object() {New Object() {"G1", True}}, Events(lObserver, IGUIObserver.GuiManEventType.DoneWriteGroupParameter))

        ' With an Invalid parameter in the group the write is refused outright, and the frame
        ' shows the runtime dictionary's message for an inconsistent download.
        m_Gui.Edit("G1", "_PARAMETER.UPPER_RANGE", "5000")
        Assert.False(m_Gui.Mirror.WriteGroupParameter("G1", "2", String.Empty, False))
        Assert.Contains(m_Context.GetRuntimeDictionaryMessage("cannot_start_incon_param_download"), m_Frame.DialogTexts)
    End Sub

    <Fact>
    Public Sub WriteGroupParameter_RefusedOrUnanswered_ShowsACommandOrCommunicationError_AndTheFramesDtmItemTheError()
        Dim lChannel As FrameStandIn.CParentCommunication = Online()
        m_Gui.Edit("G1", "_PARAMETER.UPPER_RANGE", "250")
        ' With a nonzero FailStatus the device answers with a failure: the parameter ends Invalid
        ' with a command error, not a communication error.
        m_Device.FailStatus = 16
        Assert.True(m_Gui.Mirror.WriteGroupParameter("G1", "2", String.Empty, False))
        lChannel.Deliver()
        Dim lShown As Hashtable = m_Gui.ShowParameter("_PARAMETER.UPPER_RANGE")
        Assert.Equal(ParameterState.Invalid, lShown("State"))
        Assert.True(CBool(lShown("IsCommandError")))
        Assert.False(CBool(lShown("IsCommunicationError")))

        m_Device.FailStatus = 0
        ' A silent device gives no answer: again Invalid, now as a communication error.
        ' WriteGroupParameter answers True both times, as the error shows only after Deliver.
        m_Device.Silent = True
        Assert.True(m_Gui.Mirror.WriteGroupParameter("G1", "2", String.Empty, False))
        lChannel.Deliver()
        lShown = m_Gui.ShowParameter("_PARAMETER.UPPER_RANGE")
        Assert.Equal(ParameterState.Invalid, lShown("State"))
        Assert.False(CBool(lShown("IsCommandError")))
        Assert.True(CBool(lShown("IsCommunicationError")))

        Dim lDocument As New Xml.XmlDocument()
        ' The DtmItem element lives in the FDT data types namespace, the same one Outline reads
        ' variable names from.
        Dim lItem As Xml.XmlElement = CType(lDocument.AppendChild(lDocument.CreateElement("fdt", "DtmItem", "x-schema:FDTDataTypesSchema.xml")), Xml.XmlElement)
        Assert.True(CType(m_Context.DataModel.GetParameterList("_PARAMETER").Lookup("UPPER_RANGE"), MIDETRA.DTM.FDT.Runtime.IRTParameter2).WriteToDtmItem(lItem, True))
        ' local-name() matches the elements whatever their namespace, since no namespace manager
        ' is passed to the query.
        Dim lError As Xml.XmlElement = CType(lItem.SelectSingleNode("*[local-name()='ItemError']/*[local-name()='CommunicationError']"), Xml.XmlElement)
        Assert.Equal("ErrorFromDevice", lError.GetAttribute("communicationError"))
        Assert.Equal("0", lError.GetAttribute("tag"))
    End Sub

    <Fact>
    Public Sub CyclicRefreshGroupParameter_StopAnswersTrueAfterARefreshRan_FalseWithoutOne_ItsProgressIsCyclic()
        Dim lChannel As FrameStandIn.CParentCommunication = Online()
        Dim lObserver As GuiStandIn.CGuiObserver = m_Gui.RegisterObserver("G1", "4")
        ' An interval of 0 stops the refresh; with none running it answers False.
        Assert.False(m_Gui.Mirror.CyclicRefreshGroupParameter(0, "G1", "4", String.Empty, False))
        Assert.True(m_Gui.Mirror.CyclicRefreshGroupParameter(200, "G1", "4", String.Empty, False))
        lChannel.Deliver()
        ' Stopping answers True only the first time after a refresh ran; a second stop answers
        ' False.
        Assert.True(m_Gui.Mirror.CyclicRefreshGroupParameter(0, "G1", "4", String.Empty, False))
        Assert.False(m_Gui.Mirror.CyclicRefreshGroupParameter(0, "G1", "4", String.Empty, False))
        ' Payload item 2 of a progress event is the cyclic flag; every event during the refresh
        ' carries True.
        Dim lCyclic As Object() = Events(lObserver, IGUIObserver.GuiManEventType.GuiManEventProcessProgress).Select(Function(aArgs) CType(aArgs, Object())(2)).ToArray()
        Assert.NotEmpty(lCyclic)
        Assert.All(lCyclic, Sub(aCyclic) Assert.True(CBool(aCyclic)))

        Assert.True(m_Gui.Mirror.ReadGroupParameter("G1", "4", String.Empty, False))
        lChannel.Deliver()
        ' A single read ends with a progress event whose flag is False.
        Assert.False(CBool(CType(Events(lObserver, IGUIObserver.GuiManEventType.GuiManEventProcessProgress).Last(), Object())(2)))
    End Sub

    <Fact>
    Public Sub CyclicRefreshGroupParameter_BringsTwoDeviceChanges_UntilItIsStopped()
        Dim lChannel As FrameStandIn.CParentCommunication = Online()
        Dim lObserver As GuiStandIn.CGuiObserver = m_Gui.RegisterObserver("G1", "4")
        m_Device.Values("_PARAMETER.PV") = 1.5F
        ' An interval of 200 starts the refresh; its first cycle brings 1.5 once delivered.
        Assert.True(m_Gui.Mirror.CyclicRefreshGroupParameter(200, "G1", "4", String.Empty, False))
        lChannel.Deliver()
        Assert.Equal(1.5F, Server.GetParameter("_PARAMETER.PV").Value)

        m_Device.Values("_PARAMETER.PV") = 2.5F
        Dim lWatch As Diagnostics.Stopwatch = Diagnostics.Stopwatch.StartNew()
        ' Waits up to 5 seconds until the next cycle waits to send, then 50 ms more, so Deliver
        ' meets the second request and brings 2.5.
        While m_Context.Communicator.CommState <> MIDETRA.DTM.FDT.Runtime.CRTCommunicator.RTCommunicatorCommState.CommTxWaiting AndAlso lWatch.ElapsedMilliseconds < 5000
            Threading.Thread.Sleep(10)
        End While
        Threading.Thread.Sleep(50)
        lChannel.Deliver()
        Assert.Equal(2.5F, Server.GetParameter("_PARAMETER.PV").Value)

        m_Gui.Mirror.CyclicRefreshGroupParameter(0, "G1", "4", String.Empty, False)
        m_Device.Values("_PARAMETER.PV") = 3.5F
        ' 400 ms is twice the interval, yet after the stop 3.5 never arrives: exactly two cyclic
        ' reads are done and one cancel is heard.
        Threading.Thread.Sleep(400)
        lChannel.Deliver()
        Assert.Equal(2.5F, Server.GetParameter("_PARAMETER.PV").Value)
        Assert.Equal(2, Events(lObserver, IGUIObserver.GuiManEventType.DoneReadGroupParameterCyclic).Length)
        Assert.Single(Events(lObserver, IGUIObserver.GuiManEventType.CancleReadWriteParameter))
    End Sub

    ''' <summary>
    ''' A GUI "G1" that reads group 2 once more as soon as it hears its first read is done.
    ''' </summary>
    Private Class CReadAgainGui
        Inherits GuiStandIn.CGuiObserver

        ''' <summary>
        ''' Set by the test before registering, so the handler can start the next read.
        ''' </summary>
        Public Mirror As IGUIMirror

        Public Sub New()
            MyBase.New("G1", "2")
        End Sub

        Public Overrides Function GUIEvent(ByVal aEvent As IGUIObserver.GuiManEventType, Optional ByVal aEventParameter As Object = Nothing) As Boolean
            ' The base records the event first, so the count below already includes it.
            MyBase.GUIEvent(aEvent, aEventParameter)
            ' Restarts only on the first DoneReadGroupParameter, so exactly one further read runs
            ' and the handler does not loop.
            If GuiEditTests.Events(Me, IGUIObserver.GuiManEventType.DoneReadGroupParameter).Length = 1 AndAlso aEvent = IGUIObserver.GuiManEventType.DoneReadGroupParameter Then
                Mirror.ReadGroupParameter("G1", "2", String.Empty, False)
            End If
            Return True
        End Function
    End Class

    <Fact>
    Public Sub ReadGroupParameter_StartedAgainWhenTheGuiHearsTheEnd_RunsToItsOwnEnd()
        Dim lChannel As FrameStandIn.CParentCommunication = Online()
        Dim lGui As New CReadAgainGui With {.Mirror = CType(Server.DtmMirror, IGUIMirror)}
        ' Registers the observer directly on the data server with control context 0.
        m_Dtm.DataServer.RegisterGuiObserver(CType(0, IGUIObserver.eControlingContext), lGui)

        Assert.True(lGui.Mirror.ReadGroupParameter("G1", "2", String.Empty, False))
        lChannel.Deliver()

        ' A single Deliver ends both reads, and the communicator is idle afterwards.
        Assert.Equal(2, Events(lGui, IGUIObserver.GuiManEventType.DoneReadGroupParameter).Length)
        Assert.False(m_Context.Communicator.CommunicationIsBusy)
    End Sub

    <Fact>
    Public Sub ReadGroupParameter_WithChildren_ReadsThem_CancelStopsOnlyARunningOne()
        Dim lChannel As FrameStandIn.CParentCommunication = Online()
        m_Device.Values("_PARAMETER.UPPER_RANGE") = 12.5F
        m_Device.Values("_PARAMETER.MESSAGE") = "From the device"
        ' With the last argument True the read of group 1 includes its children and brings both
        ' device values.
        Assert.True(m_Gui.Mirror.ReadGroupParameter("G1", "1", String.Empty, True))
        lChannel.Deliver()
        Assert.Equal(12.5F, Server.GetParameter("_PARAMETER.UPPER_RANGE").Value)
        Assert.Equal("From the device", Server.GetParameter("_PARAMETER.MESSAGE").Value)
        ' Cancel answers False when no read is running.
        Assert.False(m_Gui.Mirror.CancelReadWriteParameter("G1"))

        Dim lObserver As GuiStandIn.CGuiObserver = m_Gui.RegisterObserver("G1", "2")
        m_Device.Values("_PARAMETER.UPPER_RANGE") = 99.0F
        Assert.True(m_Gui.Mirror.ReadGroupParameter("G1", "2", String.Empty, False))
        ' A read cancelled before Deliver leaves the value at 12.5, and its done event carries
        ' False.
        Assert.True(m_Gui.Mirror.CancelReadWriteParameter("G1"))
        lChannel.Deliver()
        Assert.Equal(12.5F, Server.GetParameter("_PARAMETER.UPPER_RANGE").Value)
        Assert.Equal(New Object() {New Object() {"G1", False}}, Events(lObserver, IGUIObserver.GuiManEventType.DoneReadGroupParameter))

        ' Without its children group 1 has no upload commands: the read is refused and the frame
        ' shows that message.
        Assert.False(m_Gui.Mirror.ReadGroupParameter("G1", "1", String.Empty, False))
        Assert.Contains(m_Context.GetRuntimeDictionaryMessage("no_commands_for_param_upload"), m_Frame.DialogTexts)
    End Sub

    <Fact>
    Public Sub RegisterGroup_TheGuiHearsChangesOfTheGroupsParametersOnly_UntilDeregistered()
        Dim lObserver As New GuiStandIn.CGuiObserver("G1", "2")
        ' An unknown group id is refused.
        Assert.True(m_Gui.RegisterGroup(lObserver, "2", True))
        Assert.False(m_Gui.RegisterGroup(lObserver, "99", True))
        m_Gui.Edit("G1", "_PARAMETER.MESSAGE", "Hello")
        Server.GetParameter("_PARAMETER.PV").Value = 1.5F
        ' Only the Message edit of group 2 is heard; the change of PV, which group 4 reads, is
        ' not.
        Assert.Single(lObserver.Events)

        ' False deregisters; the next edit adds nothing, and the single event held is
        ' gmeProcessTriggers.
        Assert.True(m_Gui.RegisterGroup(lObserver, "2", False))
        m_Gui.Edit("G1", "_PARAMETER.MESSAGE", "Again")
        Assert.Single(lObserver.Events)
        Assert.Equal(IGUIObserver.GuiManEventType.gmeProcessTriggers, lObserver.Events(0).Key)
    End Sub

    <Fact>
    Public Sub UserLevelAndRole_FollowTheFramesUser_AdministratorBeforeLevel()
        Dim lFdt As Jigfdt.Fdt100.IDtm = m_Dtm
        Assert.True(lFdt.Config("<UserInformation userLevel=""Engineer"" administrator=""false"" oemService=""false""/>"))
        m_Dtm.DtmEvent(MIDETRA.DTM.FDT.Runtime.CRTDtmInterface.RTDtmEventType.FdtStateChanged, MIDETRA.DTM.FDT.Runtime.CRTDtmInterface.RTDtmFdtState.Prepared)
        Assert.Equal(MIDETRA.DTM.GUI.Interface.UserRoleStates.Engineer, m_Gui.Mirror.UserRole)
        ' UserLevel is the integer value of the role.
        Assert.Equal(CInt(MIDETRA.DTM.GUI.Interface.UserRoleStates.Engineer), m_Gui.Mirror.UserLevel)

        ' The administrator flag wins over the Service level, and the role follows without a new
        ' state event.
        Assert.True(lFdt.Config("<UserInformation userLevel=""Service"" administrator=""true"" oemService=""true""/>"))
        Assert.Equal(MIDETRA.DTM.GUI.Interface.UserRoleStates.Administrator, m_Gui.Mirror.UserRole)
    End Sub

    <Fact>
    Public Sub Languages_OfTheDictionaries_TheCurrentOneIsSetForTheRuntime()
        ' The language ids come in this order.
        Assert.Equal(New Integer() {1033, 1031}, m_Gui.Mirror.LanguageIds)
        ' Setting the language changes both the runtime context and the mirror.
        m_Gui.Mirror.SetCurrentLanguageId(1031)
        Assert.Equal(1031, m_Context.CurrentLanguageId)
        Assert.Equal(1031, m_Gui.Mirror.CurrentLanguageId)
    End Sub

    <Fact>
    Public Sub DoParameterAction_WritesTheParameterIntoTheDevice()
        Dim lChannel As FrameStandIn.CParentCommunication = Online()
        Dim lObserver As GuiStandIn.CGuiObserver = m_Gui.RegisterObserver("G1", "2")
        m_Gui.Edit("G1", "_PARAMETER.MESSAGE", "Action")
        ' The action takes the parameter object from the mirror and writes its edited value; after
        ' Deliver the observer hears one DoneWriteParameter.
        Assert.True(m_Gui.Mirror.DoParameterAction("G1", m_Gui.Mirror.GetParameter("_PARAMETER.MESSAGE")))
        lChannel.Deliver()
        Assert.Equal("Action", m_Device.Values("_PARAMETER.MESSAGE"))
        Assert.Single(Events(lObserver, IGUIObserver.GuiManEventType.DoneWriteParameter))
    End Sub

    <Fact>
    Public Sub Environment_ModelTraceAndEventLog_GoToTheDtmsTrace()
        Dim lEnvironment As CDtmAppEnvironment = CType(Server.DtmMirror.Environment, CDtmAppEnvironment)
        ' A new GUID makes the traced line unique to this run.
        Dim lstrText As String = Guid.NewGuid().ToString()
        lEnvironment.TraceMessage(lstrText, MIDETRA.DTM.Model.DataModel.TSeverity.HIGHLIGHT)
        ' Asking for an unknown function id logs a message into the same file as the trace.
        m_Gui.Mirror.GetRootGroupOfFunction("77")
        Dim lLog As String = IO.File.ReadAllText(IO.Path.Combine(m_Context.XmlHelpers.AppDataPath, "ExampleDeviceDtm.log"))
        Assert.Matches("Highlight .*" & lstrText, lLog)
        Assert.Contains("No tree item in treetable for dtm function 77 found", lLog)
    End Sub

    <Fact>
    Public Sub PropertyStore_AChangeIsHeardByTheOtherListenerOnly_PersistentStoreLivesInTheDataSet()
        Dim lEnvironment As CDtmAppEnvironment = CType(Server.DtmMirror.Environment, CDtmAppEnvironment)
        Dim lStore As MIDETRA.DTM.Model.PrivateFunctions.IPropertyStore = lEnvironment.GetPropertyStore("Units", False)
        ' The same name with False answers the same store object.
        Assert.Same(lStore, lEnvironment.GetPropertyStore("Units", False))
        Dim lHeard As New Concurrent.ConcurrentQueue(Of String)
        Dim lBHeard As New Threading.ManualResetEvent(False)
        ' Listener A and B record who was told what; B also signals the event, as notification may
        ' arrive on another thread.
        lStore.AddListener("A", Sub(aFrom, aTo, aMsg) lHeard.Enqueue(aTo & ":" & aMsg))
        lStore.AddListener("B", Sub(aFrom, aTo, aMsg)
                                    lHeard.Enqueue(aTo & ":" & aMsg)
                                    lBHeard.Set()
                                End Sub)
        lStore.Data("Unit") = "bar"
        lStore.Notify("A", "Unit")
        Assert.True(lBHeard.WaitOne(5000))
        ' After B is heard, 100 ms more give A a chance to be told; the queue shows that the
        ' sender itself is skipped.
        Threading.Thread.Sleep(100)
        Assert.Equal(New String() {"B:Unit"}, lHeard.ToArray())

        ' The persistent store is a separate object; writing to it stores the value in the data
        ' set's "Units" property and marks the data Modified.
        Dim lPersistent As MIDETRA.DTM.Model.PrivateFunctions.IPropertyStore = lEnvironment.GetPropertyStore("Units", True)
        Assert.NotSame(lStore, lPersistent)
        lPersistent.Data("Unit") = "psi"
        Assert.Equal("psi", CType(m_Context.PersistMan.ReadProperty("Units", Nothing), Hashtable)("Unit"))
        Assert.Equal(MIDETRA.DTM.FDT.Runtime.IRTPersist.RTDataPersistState.Modified, m_Context.DtmDataState.DataPersistState)
    End Sub

End Class
