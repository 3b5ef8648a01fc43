Imports System.Xml
Imports ExampleDeviceDtm
Imports MIDETRA.DTM.DeviceDTM.Business
Imports MIDETRA.DTM.FDT.Runtime
Imports Xunit

''' <summary>
''' The frame's parameter access, the DTM information and the channels of the
''' example DTM, through the runtime's IRTDataModel.
''' </summary>
Public Class ParameterAccessTests

    ''' <summary>
    ''' Exercises the example DTM's runtime data model the way a frame uses it. The tests cover
    ''' parameter values written into and read back from FDT XML elements (DtmVariable, DtmItemInfo,
    ''' DtmItem), named parameter lists, device data, channels and DTM information. StartModel
    ''' starts a fresh DTM for each test and hands back its context by reference, so tests can set
    ''' and check the persist state around a call. NewFdtElement makes an empty root element in the
    ''' FDT namespace for a Write call to fill, and Fdt queries it with that namespace under the
    ''' prefix fdt. Reads are checked by editing the written XML and reading it back.
    ''' </summary>
    Private Const FdtNamespace As String = "x-schema:FDTDataTypesSchema.xml"
    ''' <summary>
    ''' The same string as the channel's bus category in GuiServerTests, here without braces, as the
    ''' device versions list it.
    ''' </summary>
    Private Const HartCategory As String = "036D1498-387B-11D4-86E1-00E0987270B9"

    Private Shared Function StartModel(ByRef aContext As CDtmContext) As IRTDataModel
        aContext = New CDtmContext()
        Dim lInitialized As Boolean
        ' The DTM object itself is dropped; only its context and data model are used.
        StartTests.StartDtm(aContext, New FrameStandIn.CFrame(), True, lInitialized)
        Assert.True(lInitialized)
        Return aContext.DataModel
    End Function

    ''' <summary>
    ''' An empty fdt element (DtmVariable, DtmItem ...) of a new document, as the runtime hands it over.
    ''' </summary>
    Private Shared Function NewFdtElement(ByVal astrName As String) As XmlElement
        Dim lDocument As New XmlDocument()
        ' The element becomes the document root, so OwnerDocument and the namespace lookup in Fdt
        ' work on it.
        Return CType(lDocument.AppendChild(lDocument.CreateElement("fdt", astrName, FdtNamespace)), XmlElement)
    End Function

    Private Shared Function Fdt(ByVal aElement As XmlElement, ByVal astrXPath As String) As XmlElement
        ' The manager must share the document's name table and bind the fdt prefix, otherwise
        ' XPath with fdt: names cannot be evaluated.
        Dim lNamespaces As New XmlNamespaceManager(aElement.OwnerDocument.NameTable)
        lNamespaces.AddNamespace("fdt", FdtNamespace)
        ' Returns Nothing when no node matches, which tests use to assert that an element is
        ' absent.
        Return CType(aElement.SelectSingleNode(astrXPath, lNamespaces), XmlElement)
    End Function

    <Fact>
    Public Sub DtmVariable_FloatAndEnumeration_WrittenAndReadBackAsVariants()
        Dim lContext As CDtmContext = Nothing
        Dim lList As IRTParameterList = StartModel(lContext).GetParameterList("_PARAMETER")
        ' Lookup accepts "/UPPER_RANGE" here and "UPPER_RANGE" elsewhere, so a leading slash finds
        ' the same parameter.
        Dim lRange As IRTParameter2 = CType(lList.Lookup("/UPPER_RANGE"), IRTParameter2)
        Dim lEnum As IRTParameter2 = CType(lList.Lookup("TRANSFER_FUNCTION"), IRTParameter2)

        Dim lVariable As XmlElement = NewFdtElement("DtmVariable")
        Assert.True(lRange.WriteToDtmVariable(lVariable))
        ' The semantic information for the EXAMPLE application domain carries the semanticId
        ' UpperRange.
        Assert.Equal("UpperRange", Fdt(lVariable, "fdt:SemanticInformation[@applicationDomain='EXAMPLE']").GetAttribute("semanticId"))
        Assert.Equal("float", Fdt(lVariable, "fdt:Value/fdt:Variant").GetAttribute("dataType"))
        Dim lNumber As XmlElement = Fdt(lVariable, "fdt:Value/fdt:Variant/fdt:NumberData")
        ' The start value 100 is written as the number attribute, and the unchanged element
        ' compares equal.
        Assert.Equal("100", lNumber.GetAttribute("number"))
        Assert.True(lRange.CompareDtmVariable(lVariable))

        lNumber.SetAttribute("number", "-12.5")
        Assert.False(lRange.CompareDtmVariable(lVariable))
        ' Setting NotSaved first makes the switch to Persistent after a successful read visible.
        lContext.DtmDataState.DataPersistState = IRTPersist.RTDataPersistState.NotSaved
        Assert.True(lRange.ReadFromDtmVariable(lVariable))
        ' The -12.5 written into the XML comes back as the Single -12.5.
        Assert.Equal(-12.5F, lRange.Value)
        Assert.Equal(IRTPersist.RTDataPersistState.Persistent, lContext.DtmDataState.DataPersistState)

        Dim lEnumVariable As XmlElement = NewFdtElement("DtmVariable")
        Assert.True(lEnum.WriteToDtmVariable(lEnumVariable))
        Dim lEntries As XmlNodeList = Fdt(lEnumVariable, "fdt:Value/fdt:Variant/fdt:EnumeratorVariable/fdt:EnumeratorEntries").ChildNodes
        ' The enumeration lists every entry by name and marks the current one, index 0 "Linear",
        ' inside Variable.
        Assert.Equal({"Linear", "Square root"}, lEntries.Cast(Of XmlElement)().Select(Function(e) e.GetAttribute("name")).ToArray())
        Dim lEntry As XmlElement = Fdt(lEnumVariable, "fdt:Value/fdt:Variant/fdt:EnumeratorVariable/fdt:Variable/fdt:EnumeratorEntry")
        Assert.Equal("0", lEntry.GetAttribute("index"))
        Assert.Equal("Linear", lEntry.GetAttribute("name"))
        ' Only the index is edited, and the read takes index 1 as byte 1 even though the name
        ' still says Linear.
        lEntry.SetAttribute("index", "1")
        Assert.True(lEnum.ReadFromDtmVariable(lEnumVariable))
        Assert.Equal(CByte(1), lEnum.Value)
    End Sub

    <Fact>
    Public Sub DtmVariable_WrongTypeIsRefused_LockedIsWrittenAsDisplay_DisplayNameIsRead()
        Dim lContext As CDtmContext = Nothing
        Dim lList As IRTParameterList = StartModel(lContext).GetParameterList("FDT")
        ' The FDT list finds the same UPPER_RANGE, still at its start value of 100.
        Dim lRange As IRTParameter2 = CType(lList.Lookup("UPPER_RANGE"), IRTParameter2)
        Dim lEnum As IRTParameter2 = CType(lList.Lookup("TRANSFER_FUNCTION"), IRTParameter2)

        Dim lVariable As XmlElement = NewFdtElement("DtmVariable")
        lRange.WriteToDtmVariable(lVariable)
        Fdt(lVariable, "fdt:Value/fdt:Variant").SetAttribute("dataType", "double")
        lContext.DtmDataState.DataPersistState = IRTPersist.RTDataPersistState.NotSaved
        ' With dataType changed from float to double the read fails, the value stays 100 and the
        ' persist state stays NotSaved, so a refused read changes nothing.
        Assert.False(lRange.ReadFromDtmVariable(lVariable))
        Assert.Equal(100.0F, lRange.Value)
        Assert.Equal(IRTPersist.RTDataPersistState.NotSaved, lContext.DtmDataState.DataPersistState)

        lEnum.SetLocked(True)
        Dim lLocked As XmlElement = NewFdtElement("DtmVariable")
        ' While locked, the enumeration is written as a Display string, here "0", with no Variant.
        Assert.True(lEnum.WriteToDtmVariable(lLocked))
        Assert.Null(Fdt(lLocked, "fdt:Value/fdt:Variant"))
        Dim lDisplay As XmlElement = Fdt(lLocked, "fdt:Value/fdt:Display")
        Assert.Equal("0", lDisplay.GetAttribute("string"))

        lDisplay.SetAttribute("string", "Square root")
        ' The Display string is read by entry name, so "Square root" becomes byte 1.
        Assert.True(lEnum.ReadFromDtmVariable(lLocked))
        Assert.Equal(CByte(1), lEnum.Value)
    End Sub

    Private Shared Function WriteInfo(ByVal aParameter As IRTParameter2) As XmlElement
        Dim lInfo As XmlElement = NewFdtElement("DtmItemInfo")
        Assert.True(aParameter.WriteToDtmItemInfo(lInfo))
        Return lInfo
    End Function

    <Fact>
    Public Sub DtmItem_InfoCarriesRangeUnitAndEnumerations_ItemIsReadBack()
        Dim lContext As CDtmContext = Nothing
        Dim lList As IRTParameterList = StartModel(lContext).GetParameterList("_PARAMETER")
        Dim lRange As IRTParameter2 = CType(lList.Lookup("UPPER_RANGE"), IRTParameter2)

        Dim lInfo As XmlElement = WriteInfo(lRange)
        ' The item info for UPPER_RANGE gives a specific item with its label, configuration kind,
        ' unit bar and a range of -1000 to 1000.
        Assert.Equal("specific", lInfo.GetAttribute("itemType"))
        Assert.Equal("Upper range value", lInfo.GetAttribute("label"))
        Assert.Equal("configuration", Fdt(lInfo, "fdt:ItemKind").GetAttribute("itemKind"))
        Assert.Equal("bar", Fdt(lInfo, "fdt:UnitDescription/fdt:EnumeratorEntry").GetAttribute("name"))
        ' Range numbers are read as attributes in the FDT namespace, unlike the plain number
        ' attribute of a DtmVariable.
        Assert.Equal("-1000", Fdt(lInfo, "fdt:RangeDescriptions/fdt:RangeDescription/fdt:LowerRangeDescription/fdt:NumberData").GetAttribute("number", FdtNamespace))
        Assert.Equal("1000", Fdt(lInfo, "fdt:RangeDescriptions/fdt:RangeDescription/fdt:UpperRangeDescription/fdt:NumberData").GetAttribute("number", FdtNamespace))
        Dim lEnumInfo As XmlElement = WriteInfo(CType(lList.Lookup("ALARM_MASK"), IRTParameter2))
        ' ALARM_MASK describes three bit enumerator entries and, having no range, writes no
        ' RangeDescriptions element.
        Assert.Equal(3, Fdt(lEnumInfo, "fdt:ValueDescription/fdt:PossibleEnumerations/fdt:BitEnumeratorEntries").ChildNodes.Count)
        Assert.Null(Fdt(lEnumInfo, "fdt:RangeDescriptions"))

        Dim lItem As XmlElement = NewFdtElement("DtmItem")
        ' Both the write and the read take True as second argument, and the edited 7.25 comes back
        ' as the value.
        Assert.True(lRange.WriteToDtmItem(lItem, True))
        Fdt(lItem, "fdt:Variant/fdt:NumberData").SetAttribute("number", "7.25")
        Assert.True(lRange.ReadFromDtmItem(lItem, True))
        Assert.Equal(7.25F, lRange.Value)
    End Sub

    <Fact>
    Public Sub ParameterLists_OnlineCompareHoldsOnlyReadableParameters()
        Dim lContext As CDtmContext = Nothing
        Dim lModel As IRTDataModel = StartModel(lContext)

        Dim lOnline As IRTParameterList = lModel.GetParameterList("ONLINE_COMPARE")
        Dim lWalked As New List(Of String)
        ' Walks the list with First and NextOf until Nothing; this order must match ParameterNames
        ' exactly.
        Dim lParameter As IRTParameter = lOnline.First()
        While lParameter IsNot Nothing
            lWalked.Add(lParameter.FullName)
            lParameter = lOnline.NextOf(lParameter)
        End While
        Assert.Equal({"FDT_DEVICE_STATUS", "UPPER_RANGE", "TRANSFER_FUNCTION", "MESSAGE", "ALARM_MASK"}, lWalked.ToArray())
        Assert.Equal(lWalked.ToArray(), lOnline.ParameterNames)

        Dim lOffline As String() = lModel.GetParameterList("OFFLINE_COMPARE").ParameterNames
        Assert.Contains("DEVICE_TAG", lOffline)
        ' OFFLINE_COMPARE holds DEVICE_TAG but not PV.
        Assert.DoesNotContain("PV", lOffline)
        Assert.Equal({"FDT_DEVICE_STATUS"}, lModel.GetParameterList("DEVICE_STATUS").ParameterNames)
        Assert.Equal({"DEVICE_ADDRESS", "DEVICE_TAG", "UPPER_RANGE", "PV"}, lModel.GetParameterList("SINGLE_DEVICE_DATA").ParameterNames)
        ' An empty list name gives the same names as FDT, while _MAIN gives none.
        Assert.Equal(lModel.GetParameterList("FDT").ParameterNames, lModel.GetParameterList("").ParameterNames)
        Assert.Empty(lModel.GetParameterList("_MAIN").ParameterNames)
    End Sub

    <Fact>
    Public Sub DeviceData_ReadsAndWritesMainParameters_BusCategoryOnlyOfTheDevice()
        Dim lContext As CDtmContext = Nothing
        Dim lModel As IRTDataModel = StartModel(lContext)
        Dim lServer As CDtmServer = CType(lModel, CDtmDataModel).GetDataServer(Guid.Empty)

        ' The address set as 5 is stored as byte 5 in _MAIN.DEVICE_ADDRESS and read back through
        ' PhysicalAddress, while Bmcp has no value.
        lModel.DeviceData(IRTDataModel.RTDeviceDataKey.DeviceAddress) = 5
        Assert.Equal(CByte(5), lServer.GetParameter("_MAIN.DEVICE_ADDRESS").Value)
        Assert.Equal(CByte(5), lModel.DeviceData(IRTDataModel.RTDeviceDataKey.PhysicalAddress))
        Assert.Null(lModel.DeviceData(IRTDataModel.RTDeviceDataKey.Bmcp))

        Dim lProfibus As String = "036D1499-387B-11D4-86E1-00E0987270B9"
        ' Setting the other bus category throws InvalidOperationException and leaves the active
        ' one unchanged.
        Assert.Throws(Of InvalidOperationException)(Sub() lModel.ActiveBusCategory = lProfibus)
        Assert.NotEqual(lProfibus, lModel.ActiveBusCategory)
    End Sub

    <Fact>
    Public Sub IsReferencedMainParameter_TrueForTheIDNameOfAMainParameterOnly()
        Dim lContext As CDtmContext = Nothing
        Dim lServer As CDtmServer = CType(StartModel(lContext), CDtmDataModel).GetDataServer(Guid.Empty)
        Assert.True(lServer.IsReferencedMainParameter("DEVICE_TAG"))
        Assert.True(lServer.IsReferencedMainParameter("POLL_ADDRESS"))
        ' UPPER_RANGE is a parameter but not one of the main ones, so it gives False, and "0"
        ' matches no ID name.
        Assert.False(lServer.IsReferencedMainParameter("UPPER_RANGE"))
        Assert.False(lServer.IsReferencedMainParameter("0"))
    End Sub

    <Fact>
    Public Sub Channel_ParametersSetThroughXml_SurviveSaveAndLoad()
        Dim lContext As New CDtmContext()
        Dim lInitialized As Boolean
        Dim lDtm As CExampleDtm = StartTests.StartDtm(lContext, New FrameStandIn.CFrame(), True, lInitialized)
        Dim lChannels As IRTChannelList = lContext.DataModel.ChannelList()
        Dim lChannel As IRTChannel = lChannels.First()
        ' The model has exactly one channel, PvChannelId, and its path joins the tag Tag1 with PV.
        Assert.Equal(CExampleDataModel.PvChannelId, lChannel.ChannelId)
        Assert.Null(lChannels.NextOf(lChannel))
        Assert.Equal("Tag1/PV", lChannel.Fdt100GetChannelPath())

        lContext.DtmDataState.DataPersistState = IRTPersist.RTDataPersistState.Persistent
        ' XML whose id is not PV is refused and leaves the persist state Persistent; the matching
        ' id is accepted and makes it Dirty.
        Assert.False(lChannel.Fdt100SetChannelParameters("", "", "<FDTChannel id=""OTHER"" tag=""PT-1"" />"))
        Assert.Equal(IRTPersist.RTDataPersistState.Persistent, lContext.DtmDataState.DataPersistState)
        Assert.True(lChannel.Fdt100SetChannelParameters("", "", "<FDTChannel id=""PV"" tag=""PT-101"" />"))
        Assert.Equal(IRTPersist.RTDataPersistState.Dirty, lContext.DtmDataState.DataPersistState)
        ' Active is set after the XML so that Save carries both the tag and the active flag.
        lChannel.Active = True

        Dim lBag As New Hashtable()
        Assert.True(CType(lDtm, Jigfdt.Fdt100.IDtm).Save(lBag))

        Dim lNewContext As New CDtmContext()
        Dim lLoaded As Jigfdt.Fdt100.IDtm = New CExampleDtm(lNewContext, StartTests.InstallationPath, True)
        ' The new instance receives its tag and frame through Environment before Load, matching
        ' the start order.
        Assert.True(lLoaded.Environment("Tag1", New FrameStandIn.CFrame()))
        Assert.True(lLoaded.Load(lBag))
        Dim lNewChannels As IRTChannelList = lNewContext.DataModel.ChannelList()
        Assert.True(lNewChannels.First().Active)
        ' XmlOf parses the channel's parameter XML, where the tag set before Save is found again
        ' after Load.
        Assert.Equal("PT-101", XmlOf(lNewChannels.First()).GetAttribute("tag"))
    End Sub

    Private Shared Function XmlOf(ByVal aChannel As IRTChannel) As XmlElement
        Dim lDocument As New XmlDocument()
        lDocument.LoadXml(aChannel.Fdt100GetChannelParameters("", ""))
        Return lDocument.DocumentElement
    End Function

    <Fact>
    Public Sub DtmInformation_IdentifiesTheExampleVersionRowFromItsDevIdentTable()
        Dim lContext As CDtmContext = Nothing
        Dim lInformation As IRTDtmInformation = StartModel(lContext).DtmInformation

        ' A known id returns the row's protocol and four ident values in order, while a random new
        ' Guid returns Nothing.
        Dim lIdent As RTDeviceTypeIdentInfo = lInformation.GetDeviceTypeIdentInfo(New Guid("6F1C2A7E-4B3D-4E8A-9C21-7A5D3E0B9F14"))
        Assert.Equal("HART", lIdent.ProtocolInfo.Name)
        Assert.Equal({"ManufacturerId", "DeviceTypeId", "DeviceRevision", "DeviceName"}, lIdent.IdentValues.Select(Function(v) v.Name).ToArray())
        Assert.Equal({"250", "200", "1", "Example Device"}, lIdent.IdentValues.Select(Function(v) v.Value).ToArray())
        Assert.Null(lInformation.GetDeviceTypeIdentInfo(Guid.NewGuid()))

        Assert.Equal("Example Device DTM", lInformation.GetDtmInfo().Name)
        ' Exactly one device version is listed, with HartCategory as its only bus category.
        Dim lVersion As RTDeviceVersionInfo = Assert.Single(lInformation.GetDeviceVersions())
        Assert.Equal({HartCategory}, lVersion.BusCategories)
        Assert.Equal("Example Device", lVersion.Name)
        Assert.Equal({1033, 1031}, lInformation.GetDtmLanguages())
    End Sub

End Class
