Imports ExampleDeviceDtm
Imports MIDETRA.DTM.DeviceDTM.Business
Imports MIDETRA.DTM.FDT.Runtime
Imports MIDETRA.DTM.GUI.Interface.Remoting
Imports Xunit

''' <summary>
''' The function menu of the example, default function, invoke functions, user
''' interfaces, documentation and print.
''' </summary>
Public Class FunctionTests

    ''' <summary>
    ''' The example DTM with its protected default-function members open to the test.
    ''' </summary>
    Private Class CDefaultFunctionDtm
        Inherits CExampleDtm

        ''' <summary>
        ''' Counts every call of the overridden change hook, so the test can tell a real change of
        ''' the default function from a repeated or empty one.
        ''' </summary>
        Public ChangedCount As Integer

        ''' <summary>
        ''' Builds the DTM directly rather than through StartTests.StartDtm, so the test can drive
        ''' Environment and InitNew itself and watch the hook from the first call on.
        ''' </summary>
        Public Sub New(ByVal aContext As CDtmContext)
            MyBase.New(aContext, StartTests.InstallationPath, True)
        End Sub

        ''' <summary>
        ''' Makes the protected SetDefaultFunction callable from the test.
        ''' </summary>
        Public Sub SetDefault(ByVal aFunctionId As String)
            SetDefaultFunction(aFunctionId)
        End Sub

        Protected Overrides Sub OnDefaultFunctionIDChanged()
            ' Counts first and then still runs the base hook, so the DTM's own reaction to the
            ' change stays in place.
            ChangedCount += 1
            MyBase.OnDefaultFunctionIDChanged()
        End Sub
    End Class

    ''' <summary>
    ''' Every test that uses this helper starts from an initialized DTM; a failed start stops the
    ''' test here, not at a later assertion.
    ''' </summary>
    Private Shared Function Start(ByVal aContext As CDtmContext, ByVal aFrame As FrameStandIn.CFrame) As CExampleDtm
        Dim lInitialized As Boolean
        Dim lDtm As CExampleDtm = StartTests.StartDtm(aContext, aFrame, True, lInitialized)
        Assert.True(lInitialized)
        Return lDtm
    End Function

    Private Shared Function Mirror(ByVal aDtm As CExampleDtm) As CDtmMirror
        ' The cast throws InvalidCastException if DataServer is not a CDtmServer, so the mirror is
        ' only reachable through that server type.
        Return CType(aDtm.DataServer, CDtmServer).DtmMirror
    End Function

    <Fact>
    Public Sub GetDtmFunctions_GivesTheGroupTreeAsMenuWithDefaultAndDocuments()
        Dim lContext As New CDtmContext()
        Dim lDtm As CExampleDtm = Start(lContext, New FrameStandIn.CFrame())

        Dim lInfo As CRTDtmFunctionInfo = lContext.DataModel.GetDtmFunctions()
        ' Tree id 2 is both the default function and the first top-level entry, Parameterize,
        ' checked just below.
        Assert.Equal(2, lInfo.DefaultFunctionTreeId)
        Assert.Equal("Documents", lInfo.DocumentsLabel)
        ' The top level holds two entries: one function with a user interface and one group.
        Assert.Equal(2, lInfo.Items.Length)
        Dim lParameterize = Assert.IsType(Of CRTDtmFunctionInfo.CUIFunctionItem)(lInfo.Items(0))
        Assert.Equal(2, lParameterize.TreeId)
        Assert.True(lParameterize.Printable)
        Assert.True(lParameterize.Visible)
        Assert.Equal(CRTDtmFunctionInfo.DtmFunctionState.Active, lParameterize.FunctionState)
        Dim lDiagnosis = Assert.IsType(Of CRTDtmFunctionInfo.CFunctionGroup)(lInfo.Items(1))
        Assert.Equal("Fn.Diagnosis", lDiagnosis.Name)
        Assert.Equal("@Fn.Diagnosis", lDiagnosis.Label)
        Assert.Equal("Diagnosis", lDiagnosis.Descriptor)
        ' The Diagnosis group holds tree ids 4, 5 and 6 in that order; the cast inside ConvertAll
        ' fails the test if any entry is not an invoke function.
        Assert.Equal(New Integer() {4, 5, 6}, Array.ConvertAll(lDiagnosis.Items, Function(aItem) CType(aItem, CRTDtmFunctionInfo.CInvokeFunctionItem).TreeId))
        ' Entry 6 is an invoke function without a user interface, which is why no control is
        ' returned for id 6 below.
        Assert.IsNotType(Of CRTDtmFunctionInfo.CUIFunctionItem)(lDiagnosis.Items(2))

        ' The function manager caches the menu by function id: only a function with a GUI has an ActiveX control.
        Assert.Same(GetType(CExampleControl), lContext.FunctionMan.GetActiveXControl(New CRTFunctionCall() With {.FunctionId = 2}))
        Assert.Null(lContext.FunctionMan.GetActiveXControl(New CRTFunctionCall() With {.FunctionId = 6}))

        ' Help entries are keyed by a string index; each value is a label and a path relative to
        ' the installation.
        Dim lHelp As Hashtable = lDtm.DataServer.GetHelpMenuEntries()
        Assert.Equal(New String() {"Operating manual", "XMLData\Documents\Manual.pdf"}, CType(lHelp("0"), String()))
    End Sub

    <Fact>
    Public Sub OpenAndCloseActiveXControlRequest_PassTheFunctionCallToTheFrame()
        Dim lContext As New CDtmContext()
        Dim lFrame As New FrameStandIn.CFrame()
        Dim lDtm As CExampleDtm = Start(lContext, lFrame)
        Dim lServer As IGUIDataServer = lDtm.DataServer

        ' Function id and node id arrive as strings; the frame records the opened control, and
        ' GetFunctionCall maps it back to function 4 on node 3, online.
        Assert.True(lServer.OpenActiveXControlRequest("4", "3"))
        Dim lCall As IGUIFunctionCall = lServer.GetFunctionCall(lFrame.OpenedControls(0))
        Assert.Equal(4, lCall.FunctionId)
        Assert.Equal(3, lCall.NodeId)
        Assert.True(lCall.IsOnline)

        ' A non-numeric function id is refused before the frame is reached, so OpenedControls
        ' still holds a single entry.
        Assert.False(lServer.OpenActiveXControlRequest("x", ""))
        Assert.Single(lFrame.OpenedControls)
        ' The control name is handed to the frame as it was given.
        Assert.True(lServer.CloseActiveXControlRequest("Invoke1"))
        Assert.Equal("Invoke1", lFrame.ClosedControls(0))
    End Sub

    <Fact>
    Public Sub SetDefaultFunction_ReachesTheChangeHookOnlyForAnotherId()
        Dim lContext As New CDtmContext()
        Dim lDtm As New CDefaultFunctionDtm(lContext)
        ' The FDT start sequence in order: Environment with tag and frame, then InitNew with an
        ' empty string.
        Dim lFdtDtm As Jigfdt.Fdt100.IDtm = lDtm
        Assert.True(lFdtDtm.Environment("Tag1", New FrameStandIn.CFrame()))
        Assert.True(lFdtDtm.InitNew(String.Empty))
        ' After InitNew the default function is "2", the same as the menu's default tree id.
        Assert.Equal("2", lContext.FunctionMan.DtmFunctions.DefaultFunctionID)

        ' Changing from "2" to "4" reaches the hook once and stores the new id.
        lDtm.SetDefault("4")
        Assert.Equal(1, lDtm.ChangedCount)
        Assert.Equal("4", lContext.FunctionMan.DtmFunctions.DefaultFunctionID)

        ' Repeating "4" and passing an empty id both leave the count at 1, so neither reaches the
        ' hook.
        lDtm.SetDefault("4")
        lDtm.SetDefault(String.Empty)
        Assert.Equal(1, lDtm.ChangedCount)
    End Sub

    <Fact>
    Public Sub SaveDataToFileThenLoadDataFromFile_RestoresAChangedValue()
        Dim lContext As New CDtmContext()
        Dim lDtm As CExampleDtm = Start(lContext, New FrameStandIn.CFrame())
        ' The parameter is looked up by its full dotted name and cast to CDtmParameter so its
        ' Value can be set directly.
        Dim lParameter As CDtmParameter = CType(CType(lDtm.DataServer, CDtmServer).GetParameter("_PARAMETER.UPPER_RANGE"), CDtmParameter)

        ' Trace: 250 is saved, overwritten with 10, then loaded back. Both invokes answer
        ' Processing, yet the value is 250 again by the time the assertion runs.
        lParameter.Value = 250.0F
        Assert.Equal(CRTFunctionMan.InvokeFunctionResult.Processing, lContext.FunctionMan.InvokeFunction("Save1", "SaveDataToFile", 6))
        lParameter.Value = 10.0F
        Assert.Equal(CRTFunctionMan.InvokeFunctionResult.Processing, lContext.FunctionMan.InvokeFunction("Load1", "LoadDataFromFile", 5))
        Assert.Equal(250.0F, CSng(lParameter.Value))

        ' An unknown function name finishes with an error instead of Processing.
        Assert.Equal(CRTFunctionMan.InvokeFunctionResult.FinishWithError, lContext.FunctionMan.InvokeFunction("X", "Unknown", 5))
    End Sub

    <Fact>
    Public Sub GetDocumentationXML_OfAPrintRequestedGroup_HoldsItsParametersAndSeparators()
        Dim lContext As New CDtmContext()
        Dim lFrame As New FrameStandIn.CFrame()
        Dim lDtm As CExampleDtm = Start(lContext, lFrame)
        ' The mirror's print methods take the function call as XML, built here for function 2.
        Dim lCallXml As String = New CDtmFunctionCall(lContext, 2).CreateXML(lContext)
        Dim lMirror As IGUIMirror = Mirror(lDtm)

        Assert.True(lMirror.IsFunctionPrintable(lCallXml))
        ' "x" names no node, so printing is refused; node "2" is accepted and the call XML reaches
        ' the frame unchanged.
        Assert.False(lMirror.PrintGroupParameter(lCallXml, "x", False))
        Assert.True(lMirror.PrintGroupParameter(lCallXml, "2", False))
        Assert.Equal(lCallXml, lFrame.PrintedCalls(0))

        Dim lDoc As New Xml.XmlDocument()
        lDoc.LoadXml(lContext.FunctionMan.GetDocumentationXML(New CRTFunctionCall() With {.FunctionId = 2}))
        Assert.Equal("DTMDoc", lDoc.DocumentElement.LocalName)
        Dim lText As String = lDoc.OuterXml
        ' The separator label is written as a heading whose content starts with the Upper range
        ' value variable, so separators become headings over their parameters.
        Assert.Contains("label=""--- Measuring range ---""><Variable fdt:name=""Upper range value", lText)
        Assert.Contains("fdt:display=""100""", lText)
        Assert.Contains("fdt:name=""bar""", lText)
        Assert.Contains("fdt:display=""Example message""", lText)
        ' Primary value belongs to the Diagnosis group, so the printout of group 2 leaves it out.
        Assert.DoesNotContain("Primary value", lText)
    End Sub

    ''' <summary>
    ''' The headings (label and what lies under them) and variables (name) of a printout.
    ''' </summary>
    Private Shared Function Outline(ByVal aElement As Xml.XmlElement) As String
        Dim lParts As New List(Of String)
        ' SelectNodes with this path visits direct children only, in document order; any other
        ' element is skipped. Example: a heading "A" holding variables x and y gives "A(x, y)",
        ' and nested headings recurse the same way.
        For Each lChild As Xml.XmlElement In aElement.SelectNodes("Heading|Variable")
            If lChild.LocalName = "Heading" Then lParts.Add(lChild.GetAttribute("label") & "(" & Outline(lChild) & ")")
            ' The variable's name lives in the FDT data types namespace; a name without that
            ' namespace reads as an empty string.
            If lChild.LocalName = "Variable" Then lParts.Add(lChild.GetAttribute("name", "x-schema:FDTDataTypesSchema.xml"))
        Next
        Return String.Join(", ", lParts)
    End Function

    Private Shared Function PrintRoot(ByVal aContext As CDtmContext, ByVal aDtm As CExampleDtm) As String
        ' Prints node "1" with the last argument True and then reads the documentation of function
        ' 2, which after this request holds the whole nested tree shown in the root test.
        Dim lCallXml As String = New CDtmFunctionCall(aContext, 2).CreateXML(aContext)
        Assert.True(CType(Mirror(aDtm), IGUIMirror).PrintGroupParameter(lCallXml, "1", True))
        Dim lDoc As New Xml.XmlDocument()
        lDoc.LoadXml(aContext.FunctionMan.GetDocumentationXML(New CRTFunctionCall() With {.FunctionId = 2}))
        Return Outline(lDoc.DocumentElement)
    End Function

    <Fact>
    Public Sub GetDocumentationXML_OfTheRoot_HoldsEveryGroupNested_LeavesAGroupHiddenAtTheUserLevelOut()
        Dim lContext As New CDtmContext()
        Dim lDtm As CExampleDtm = Start(lContext, New FrameStandIn.CFrame())

        ' At the starting user level the outline has no Alarm mask and no Service group.
        Assert.Equal("> Example Device(> > Parameterize(Device tag, --- Measuring range ---(Upper range value [UpperRange], Transfer function), " &
                     "--- Information ---(Message)), > > Diagnosis(> > > Observe(Primary value, Device status)))", PrintRoot(lContext, lDtm))

        ' The user level is set through Config and the DTM is then told its FDT state is Prepared;
        ' after that the printout gains Alarm mask and the Service group.
        Assert.True(CType(lDtm, Jigfdt.Fdt100.IDtm).Config("<UserInformation userLevel=""Expert"" administrator=""false"" oemService=""false""/>"))
        lDtm.DtmEvent(CRTDtmInterface.RTDtmEventType.FdtStateChanged, CRTDtmInterface.RTDtmFdtState.Prepared)
        Assert.EndsWith("--- Information ---(Message, Alarm mask)), > > Diagnosis(> > > Observe(Primary value, Device status), > > > Service(Device address)))", PrintRoot(lContext, lDtm))
    End Sub

    <Fact>
    Public Sub GetDocumentationXML_OfABitField_ChecksItsSetBits_TransfersKeepTheDeviceSize()
        Dim lContext As New CDtmContext()
        Dim lDtm As CExampleDtm = Start(lContext, New FrameStandIn.CFrame())
        Dim lDevice As New DeviceStandIn.CDevice(IO.Path.Combine(StartTests.InstallationPath, "XMLData", "DTMDataModel.xml"), 0)
        ' The channel carries the device that reads its values from the same data model file the
        ' DTM uses.
        Dim lChannel As New FrameStandIn.CParentCommunication(lDevice, "{036D1498-387B-11D4-86E1-00E0987270B9}")
        Dim lParameter As CDtmParameter = CType(CType(lDtm.DataServer, CDtmServer).GetParameter("_PARAMETER.ALARM_MASK"), CDtmParameter)
        Assert.True(CType(lDtm, Jigfdt.Fdt100.IDtm).SetCommunication(lChannel))
        Assert.True(CType(lDtm, Jigfdt.Fdt100.IDtm).Config("<UserInformation userLevel=""Expert"" administrator=""false"" oemService=""false""/>"))
        lDtm.DtmEvent(CRTDtmInterface.RTDtmEventType.FdtStateChanged, CRTDtmInterface.RTDtmFdtState.Prepared)

        ' The device holds a byte, while the parameter ends up holding a Long after the upload.
        lDevice.Values("_PARAMETER.ALARM_MASK") = CByte(5)
        Assert.True(lContext.DataModel.TriggerUpDownload("Up", String.Empty, False))
        ' The test calls Deliver before checking, so the channel has handed over the device's
        ' answer by then.
        lChannel.Deliver()
        Assert.Equal(5L, lParameter.Value)
        ' Trace: 5 is binary 101, so the first and third entries are checked and the second is
        ' not.
        Assert.Contains("fdt:name=""Alarm mask"" fdt:display=""[x] Low alarm, [ ] High alarm, [x] Sensor fault""", lContext.FunctionMan.GetDocumentationXML(New CRTFunctionCall() With {.FunctionId = 2}))

        ' Downloaded as Long 2, the value reaches the device as byte 2, and the upper range keeps
        ' its single 100.0.
        lParameter.Value = 2L
        Assert.True(lContext.DataModel.TriggerUpDownload("Down", String.Empty, True))
        lChannel.Deliver()
        Assert.Equal(CByte(2), lDevice.Values("_PARAMETER.ALARM_MASK"))
        Assert.Equal(100.0F, lDevice.Values("_PARAMETER.UPPER_RANGE"))
    End Sub

    <Fact>
    Public Sub GetDocumentationXML_NotPrintableOrCancelledOnline_IsEmpty()
        Dim lContext As New CDtmContext()
        Dim lFrame As New FrameStandIn.CFrame()
        Start(lContext, lFrame)

        ' Function 6 is not printable, so its documentation is an empty string.
        Assert.Equal(String.Empty, lContext.FunctionMan.GetDocumentationXML(New CRTFunctionCall() With {.FunctionId = 6}))

        ' Function 4 is online; when the frame answers the warning with Cancel, the documentation
        ' is empty and the dialog text says the online parameters may be outdated.
        lFrame.AnswersCancel = True
        Assert.Equal(String.Empty, lContext.FunctionMan.GetDocumentationXML(New CRTFunctionCall() With {.FunctionId = 4}))
        Assert.Contains("The online parameters may be outdated", lFrame.DialogTexts(0))

        lFrame.AnswersCancel = False
        ' Without Cancel the same request returns a printout that holds Primary value.
        Assert.Contains("Primary value", lContext.FunctionMan.GetDocumentationXML(New CRTFunctionCall() With {.FunctionId = 4}))
    End Sub

End Class
