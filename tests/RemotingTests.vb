Imports ExampleDeviceDtm
Imports MIDETRA.DTM.DeviceDTM.Business
Imports MIDETRA.DTM.FDT.Runtime
Imports MIDETRA.DTM.GUI.Interface.Remoting
Imports MIDETRA.DTM.Model.DataBinding
Imports Xunit

''' <summary>
''' A GUI in another application domain connects to the example DTM through its
''' remoting root and browses the tree through the stubs.
''' </summary>
Public Class RemotingTests

    ''' <summary>
    ''' The example DTM, counting its starts of server remoting.
    ''' </summary>
    Private Class CCountingDtm
        Inherits CExampleDtm
        ''' <summary>
        ''' Counts calls to StartServerRemoting, so a test can check that repeated marshalling
        ''' starts server remoting only once.
        ''' </summary>
        Public Starts As Integer

        Public Sub New(ByVal aContext As CDtmContext)
            MyBase.New(aContext, StartTests.InstallationPath, True)
        End Sub

        Public Overrides Sub StartServerRemoting()
            ' Counted before the base call, so an exception in the base still counts.
            Starts += 1
            MyBase.StartServerRemoting()
        End Sub
    End Class

    ''' <summary>
    ''' Each test gets a new frame and context, and the constructor connects a new GUI to them.
    ''' </summary>
    Private ReadOnly m_Frame As New FrameStandIn.CFrame()
    Private ReadOnly m_Context As New CDtmContext()
    Private ReadOnly m_Gui As GuiStandIn.CGui

    Public Sub New()
        m_Gui = StartGuiOn(StartTests.InstallationPath, m_Context, m_Frame)
    End Sub

    ''' <summary>
    ''' The example DTM started behind the check on the installation at aPath, and a GUI in its
    ''' own domain connected to it.
    ''' </summary>
    Private Shared Function StartGuiOn(ByVal aPath As String, ByVal aContext As CDtmContext, ByVal aFrame As FrameStandIn.CFrame) As GuiStandIn.CGui
        Dim lInitialized As Boolean
        ' The optional path lets tests start on a copied installation with edited or deleted
        ' files.
        Dim lDtm As CExampleDtm = StartTests.StartDtm(aContext, aFrame, True, lInitialized, aPath)
        ' The GUI is connected only to a DTM that reported itself initialized.
        Assert.True(lInitialized)
        Dim lGui As GuiStandIn.CGui = GuiStandIn.CGui.CreateInNewDomain()
        lGui.Connect(lDtm.MarshalRemotingRoot())
        Return lGui
    End Function

    <Fact>
    Public Sub Connect_FirstMarshalStartsServerRemotingOnce_RootLivesForever()
        ' Built without StartDtm, so the counter starts at zero and only the marshalling below
        ' starts server remoting.
        Dim lDtm As New CCountingDtm(New CDtmContext())
        Dim lFdtDtm As Jigfdt.Fdt100.IDtm = lDtm
        Assert.True(lFdtDtm.Environment("Tag2", m_Frame))
        ' InitNew sets up an empty instance where the persistence tests call Load.
        Assert.True(lFdtDtm.InitNew(String.Empty))

        Dim lGui As GuiStandIn.CGui = GuiStandIn.CGui.CreateInNewDomain()
        Assert.True(System.Runtime.Remoting.RemotingServices.IsTransparentProxy(lGui))
        lGui.Connect(lDtm.MarshalRemotingRoot())
        lGui.Connect(lDtm.MarshalRemotingRoot())
        ' Two connects marshal the root twice, but server remoting starts once.
        Assert.Equal(1, lDtm.Starts)
        Assert.Equal(New String() {"1", "4"}, lGui.NodeKeys("4"))

        Dim lRoot As Remoting.CDtmRemotingRoot = CType(System.Runtime.Remoting.RemotingServices.Unmarshal(lDtm.MarshalRemotingRoot()), Remoting.CDtmRemotingRoot)
        ' A root without a lifetime service has no lease, so .NET remoting does not disconnect it
        ' after the lease time.
        Assert.Null(lRoot.GetLifetimeService())
        ' The root hands out the same data server object that the DTM itself uses.
        Assert.Same(lDtm.DataServer, lRoot.OriginalDataServer)
    End Sub

    ''' <summary>
    ''' The stub type that the GUI reaches through requests (interface type, arguments, ...).
    ''' </summary>
    Private Function Reach(ByVal ParamArray aSteps() As Object) As String
        ' Steps come in pairs of interface type and string arguments. For example, 4 steps give 4
        ' \ 2 - 1 = 1, so both arrays have indexes 0 and 1. An odd last step is dropped by the
        ' integer division.
        Dim lTypes(aSteps.Length \ 2 - 1) As Type
        Dim lArgs(aSteps.Length \ 2 - 1)() As String
        For lIndex As Integer = 0 To lTypes.Length - 1
            lTypes(lIndex) = CType(aSteps(2 * lIndex), Type)
            ' Each argument step must be a String array. CType throws InvalidCastException for
            ' anything else.
            lArgs(lIndex) = CType(aSteps(2 * lIndex + 1), String())
        Next
        ' The GUI returns the stub type name it reached, or Nothing when a request in the chain
        ' yields no stub.
        Return m_Gui.StubTypeName(lTypes, lArgs)
    End Function

    <Fact>
    Public Sub CreatorTables_HandOutTheStubOfEachEntry_NothingForOthers()
        Dim lNone As String() = {}
        ' The data server is reached with one empty-string argument. The other top-level entries
        ' take none.
        Assert.Equal("CRemoteDataServer", Reach(GetType(IGUIDataServer), New String() {""}))
        Assert.Equal("CRemoteCommunicator", Reach(GetType(IGUICommunicator), lNone))
        Assert.Equal("CRemoteDataState", Reach(GetType(IGUIDataState), lNone))
        Assert.Equal("CRemoteAppEnvironment", Reach(GetType(IGUIMirror), lNone, GetType(IGUIAppEnvironment), lNone))
        Assert.Equal("CRemoteParameter", Reach(GetType(IGUIMirror), lNone, GetType(IGUIParameter), New String() {"_PARAMETER.PV"}))
        ' Chains can run through a navigation node: group "2", then the application environment
        ' from it.
        Assert.Equal("CRemoteAppEnvironment", Reach(GetType(IGUIMirror), lNone, GetType(IGUINavigationNode), New String() {"GetGroup", "2"}, GetType(IGUIAppEnvironment), lNone))
        ' An extra argument after the parameter name yields no stub.
        Assert.Null(Reach(GetType(IGUIMirror), lNone, GetType(IGUIParameter), New String() {"_PARAMETER.PV", "x"}))
        ' IGUINodeItem is not an entry that can be reached first.
        Assert.Null(Reach(GetType(IGUINodeItem), lNone))
    End Sub

    <Fact>
    Public Sub Browse_RootChildrenAndParameterLabelValueAsTheExampleDescribes()
        ' ShowNode returns the node's shown properties as a Hashtable keyed by property name.
        Dim lRoot As Hashtable = m_Gui.ShowNode("GetRootGroupOfFunction", String.Empty)
        Assert.Equal("Example Device [Root]", lRoot("UiLabel"))
        Assert.Equal(New String() {"Parameterize", "Diagnosis"}, lRoot("Children"))

        Dim lItems As Hashtable() = CType(m_Gui.ShowNode("GetGroup", "2")("Items"), Hashtable())
        ' Group 2 holds 7 items. Index 1 is the separator of the next test, and index 2 is the
        ' upper range.
        Assert.Equal(7, lItems.Length)
        Assert.Equal("Device tag", lItems(0)("Label"))
        Assert.Equal("EXAMPLE", lItems(0)("Value"))
        Dim lRange As Hashtable = lItems(2)
        ' Values reach the GUI as text, so the default range shows as "100".
        Assert.Equal("100", lRange("Value"))
        Assert.Equal("Pressure at 20 mA output.", lRange("Help"))
        Assert.Equal("UpperRange", lRange("ToolTipText"))
        ' UiLabel puts the tooltip name in brackets after the label.
        Assert.Equal("Upper range value [UpperRange]", lRange("UiLabel"))
    End Sub

    <Fact>
    Public Sub Browse_SeparatorItem_HasItsLabelAndNoValue()
        Dim lSeparator As Hashtable = CType(m_Gui.ShowNode("GetGroup", "2")("Items"), Hashtable())(1)
        Assert.True(CBool(lSeparator("IsSeparator")))
        Assert.Equal("SEP_RANGE", lSeparator("Name"))
        Assert.Equal("Measuring range", lSeparator("Label"))
        Assert.Equal("Measuring range", lSeparator("UiLabel"))
        ' A separator has no Value entry at all, rather than an empty one.
        Assert.False(lSeparator.ContainsKey("Value"))
    End Sub

    <Fact>
    Public Sub Browse_ReadOnlyGroup_IsReadableButNotEditable()
        Dim lObserve As Hashtable = m_Gui.ShowNode("GetGroup", "4")
        Assert.True(CBool(lObserve("IsReadable")))
        Assert.True(CBool(lObserve("IsPrintable")))
        Assert.False(CBool(lObserve("IsWriteable")))
        Assert.False(CBool(lObserve("HasEditableParameters")))
        ' Group 4 is shown with the Chart view option.
        Assert.Equal("Chart", lObserve("ViewOption"))
        Assert.True(CBool(m_Gui.ShowNode("GetGroup", "2")("HasEditableParameters")))
    End Sub

    <Fact>
    Public Sub Browse_FlagsFollowUserLevelLocksAndDescription_ParameterView_ShowInvisibleParameterPrintsHiddenItems()
        Dim lNode As Hashtable = m_Gui.ShowNode("GetGroup", "2")
        Dim lItems As Hashtable() = CType(lNode("Items"), Hashtable())
        ' The four flags are compared as one array, in the order visible, expanded, locked, state.
        Assert.Equal(New Object() {True, False, False, ParameterState.Valid}, {lNode("IsVisible"), lNode("IsExpanded"), lNode("IsLocked"), lNode("State")})
        Assert.True(CBool(m_Gui.ShowNode("GetGroup", "3")("IsExpanded")))
        ' Item 6 is hidden, item 5 is executable, and item 2 is visible but not executable.
        Assert.Equal(New Object() {False, True, True, False}, {lItems(6)("IsVisible"), lItems(5)("IsExecutable"), lItems(2)("IsVisible"), lItems(2)("IsExecutable")})
        ' With 2 as third argument, ShowNode shows the hidden item 6 as visible.
        Assert.True(CBool(CType(m_Gui.ShowNode("GetGroup", "2", 2)("Items"), Hashtable())(6)("IsVisible")))

        ' Locking one parameter marks its item 3 and group 2 as locked. Item 2 and group 4 stay
        ' unlocked.
        CType(m_Context.DataModel.GetParameterList("_PARAMETER").Lookup("TRANSFER_FUNCTION"), IRTParameter2).SetLocked(True)
        lNode = m_Gui.ShowNode("GetGroup", "2")
        Assert.True(CBool(CType(lNode("Items"), Hashtable())(3)("IsLocked")))
        Assert.False(CBool(CType(lNode("Items"), Hashtable())(2)("IsLocked")))
        Assert.True(CBool(lNode("IsLocked")))
        Assert.False(CBool(m_Gui.ShowNode("GetGroup", "4")("IsLocked")))

        Dim lRange As Hashtable = m_Gui.ShowParameter("_PARAMETER.UPPER_RANGE")
        ' The upper range has the short name "URV", parameter icon 1 and no value icon (-1), and
        ' is not an action.
        Assert.Equal(New Object() {"URV", 1, -1, False}, {lRange("ShortName"), lRange("ParameterIconIndex"), lRange("ValueIconIndex"), lRange("IsAction")})
        Assert.Equal("URV", CType(m_Context.DataModel.GetParameterList("_PARAMETER").Lookup("UPPER_RANGE"), IRTParameter2).ShortName)
        ' Without a short name of its own, the parameter's name after the prefix is shown.
        Assert.Equal("DEVICE_TAG", m_Gui.ShowParameter("_MAIN.DEVICE_TAG")("ShortName"))
        Dim lMessage As Hashtable = m_Gui.ShowParameter("_PARAMETER.MESSAGE")
        Assert.Equal(New Object() {True, False, -1}, {lMessage("IsAction"), lMessage("IsExecute"), lMessage("ParameterIconIndex")})
        Assert.Equal(New String() {"0", "1"}, m_Gui.ShowParameter("_PARAMETER.TRANSFER_FUNCTION")("RawDisplayList"))
        Assert.Equal(-1, m_Gui.ShowParameter("_PARAMETER.TRANSFER_FUNCTION")("ValueIconIndex"))
        m_Context.DataModel.GetParameterList("_PARAMETER").Lookup("TRANSFER_FUNCTION").Value = CByte(1)
        ' The value icon follows the value: -1 while TRANSFER_FUNCTION is 0, and 1 once it is 1.
        Assert.Equal(1, m_Gui.ShowParameter("_PARAMETER.TRANSFER_FUNCTION")("ValueIconIndex"))

        Dim lCall As New CRTFunctionCall() With {.FunctionId = 2}
        ' By default, the documentation of function 2 leaves out the hidden "Alarm mask".
        Assert.DoesNotContain("Alarm mask", m_Context.FunctionMan.GetDocumentationXML(lCall))
        Dim lShowing As New CDtmContext()
        Dim lPath As String = StartTests.CopyInstallation()
        Dim lConfig As String = IO.Path.Combine(lPath, "XMLData", "ExampleDeviceDtm.xml")
        ' The copied configuration is edited so that ShowInvisibleParameter is True, leaving the
        ' shared installation untouched.
        IO.File.WriteAllText(lConfig, IO.File.ReadAllText(lConfig).Replace("ShowInvisibleParameter"">False", "ShowInvisibleParameter"">True"))
        ' A second DTM and GUI started on the edited copy show the changed setting and include the
        ' hidden parameter in the documentation.
        Dim lGui As GuiStandIn.CGui = StartGuiOn(lPath, lShowing, New FrameStandIn.CFrame())
        Assert.True(CBool(lGui.ShowData(GetType(IGUIApplicationArea))("ShowInvisibleParameter")))
        Assert.Contains("Alarm mask", lShowing.FunctionMan.GetDocumentationXML(lCall))
        IO.Directory.Delete(lPath, True)
    End Sub

    <Fact>
    Public Sub Browse_UnknownIds_RootForAFunctionNothingForAGroup()
        ' An unknown function id falls back to the root group, key "1". An unknown group id gives
        ' Nothing.
        Assert.Equal("1", m_Gui.ShowNode("GetRootGroupOfFunction", "99")("Key"))
        Assert.Null(m_Gui.ShowNode("GetGroup", "99"))
    End Sub

    <Fact>
    Public Sub IdentificationData_ImagesGiveTheirPaths_AMissingOneIsEmptyAndLogged_AMissingIconLeftOut()
        Dim lData As Hashtable = m_Gui.ShowData(GetType(IGUIIdentificationData))
        Assert.Equal("Example Device", lData("Line1Text"))
        Assert.Equal("250/200/1", lData("Line2Text"))
        Assert.Equal("Example pressure transmitter", lData("Line3Text"))
        ' The image paths point at existing files, and the company image resolves to Company.png.
        Assert.True(IO.File.Exists(CStr(lData("CompanyImagePath"))))
        Assert.EndsWith("Company.png", CStr(lData("CompanyImagePath")))
        Assert.True(IO.File.Exists(CStr(lData("DeviceImagePath"))))
        Assert.Equal("http://www.example.com/", lData("CompanyImageUrlPath"))
        ' With every image present, nothing is logged as not found.
        Assert.DoesNotContain(m_Frame.ErrorLog, Function(aLine) aLine.Contains("not found"))

        Dim lPath As String = StartTests.CopyInstallation()
        IO.File.Delete(IO.Path.Combine(lPath, "XMLData", "Images", "Device.png"))
        ' Deleting one image and one icon in a copy shows how each missing file is handled.
        IO.File.Delete(IO.Path.Combine(lPath, "XMLData", "Icons", "Function.ico"))
        Dim lFrame As New FrameStandIn.CFrame()
        Dim lGui As GuiStandIn.CGui = StartGuiOn(lPath, New CDtmContext(), lFrame)
        ' A missing image gives an empty path plus a frame error log line naming the image and its
        ' table.
        Assert.Equal(String.Empty, lGui.ShowData(GetType(IGUIIdentificationData))("DeviceImagePath"))
        Assert.Contains("Image 'DEVICE_IMAGE' of table Maintable not found.", lFrame.ErrorLog)
        ' A missing icon is simply left out of the image list: only key "1" remains.
        Assert.Equal(New Object() {"1"}, CType(lGui.ShowData(GetType(IGUIApplicationArea))("ParameterImageList"), Hashtable).Keys.Cast(Of Object).ToArray())
        IO.Directory.Delete(lPath, True)
    End Sub

    <Fact>
    Public Sub ApplicationDataAndTables_Icons_TranslatedMainTable_CommonTable()
        Dim lData As Hashtable = m_Gui.ShowData(GetType(IGUIApplicationArea))
        Dim lIcons As Hashtable = CType(lData("ParameterImageList"), Hashtable)
        ' The keys are sorted before comparing because Hashtable order is not defined.
        Assert.Equal(New Object() {"1", "2"}, lIcons.Keys.Cast(Of Object).OrderBy(Function(aKey) aKey).ToArray())
        Assert.EndsWith("Parameter.ico", CStr(lIcons("1")))
        Assert.False(CBool(lData("ShowInvisibleParameter")))

        ' Without a table name, TableEntries reads the main table, with its entry translated.
        Assert.Equal("Example pressure transmitter", m_Gui.TableEntries()("ADDITIONAL_INFO_LINE"))
        Assert.Equal("http://www.example.com/manual", m_Gui.TableEntries("SUPPORT")("Manual"))
        ' An unknown table gives an empty result rather than an error.
        Assert.Empty(m_Gui.TableEntries("NO_TABLE"))
    End Sub

    <Fact>
    Public Sub ExternalControl_OfGroupAndParameter_ReachesTheirFunctionDependency()
        Dim lType As Type = GetType(Remoting.IDtmExternalControl)
        ' The GUI asks about a group with -1, or about a group and an item index. Each call
        ' returns the external control's function dependency twice.
        Assert.Equal(New String() {"TrendView", "TrendView"}, m_Gui.ExternalControlFunction(lType, "4", -1))
        Assert.Equal(New String() {"RangeWizard", "RangeWizard"}, m_Gui.ExternalControlFunction(lType, "2", 2))
    End Sub

End Class
