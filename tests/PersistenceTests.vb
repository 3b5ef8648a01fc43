Imports ExampleDeviceDtm
Imports MIDETRA.DTM.DeviceDTM.Business
Imports MIDETRA.DTM.FDT.Runtime
Imports MIDETRA.DTM.GUI.Interface.Remoting
Imports Xunit

''' <summary>
''' The frame saves and loads the instance data set; language and texts.
''' </summary>
Public Class PersistenceTests

    ''' <summary>
    ''' The frame's part for a saved instance: a context, the concrete DTM, Environment and Load.
    ''' </summary>
    Private Shared Function LoadDtm(ByVal aContext As CDtmContext, ByVal aBag As Hashtable) As CExampleDtm
        ' Builds a fresh DTM over the given context without StartTests.StartDtm, so the
        ' Environment and Load calls below are its only setup, as for an instance the frame
        ' reopens from a project.
        Dim lDtm As New CExampleDtm(aContext, StartTests.InstallationPath, True)
        ' Environment and Load are called through the Jigfdt.Fdt100.IDtm view of the DTM, which is
        ' how the frame reaches them.
        Dim lFdtDtm As Jigfdt.Fdt100.IDtm = lDtm
        ' Environment comes before Load. The tag "Tag2" handed over here is what the save-and-load
        ' test later finds as DtmMirror.SystemTag of the loaded instance.
        Assert.True(lFdtDtm.Environment("Tag2", New FrameStandIn.CFrame()))
        ' Load may write converted entries back into aBag itself, which is why the old-format test
        ' inspects the bag it passed in after the call.
        Assert.True(lFdtDtm.Load(aBag))
        Return lDtm
    End Function

    Private Shared Function Server(ByVal aDtm As CExampleDtm) As CDtmServer
        ' CType throws InvalidCastException if DataServer is not a CDtmServer. The concrete type
        ' is needed to reach GetParameter, DtmMirror, DtmServerContext and the translation
        ' helpers.
        Return CType(aDtm.DataServer, CDtmServer)
    End Function

    <Fact>
    Public Sub SaveLoad_ChangedValueComesBackInANewInstance()
        Dim lInitialized As Boolean
        Dim lDtm As CExampleDtm = StartTests.StartDtm(New CDtmContext(), New FrameStandIn.CFrame(), True, lInitialized)
        Dim lGui As New GuiStandIn.CGuiObserver("Gui1", "2")
        Assert.True(lDtm.DataServer.RegisterGuiObserver(CType(0, IGUIObserver.eControlingContext), lGui))
        ' 250 differs from the default upper range of 100 seen in the read/write tests, so a 250
        ' in the new instance can only have come through the bag.
        Server(lDtm).GetParameter("_PARAMETER.UPPER_RANGE").Value = 250.0F

        Dim lBag As New Hashtable()
        ' Save writes the instance data set into the Hashtable and returns True on success.
        Assert.True(CType(lDtm, Jigfdt.Fdt100.IDtm).Save(lBag))
        ' Beside the parameter value, Save stores a UTC entry of type Date under the parameter's
        ' name plus ".UTC".
        Assert.IsType(Of Date)(lBag("_PARAMETER.UPPER_RANGE.UTC"))
        ' _PARAMETER.PV is left out of the saved bag.
        Assert.False(lBag.Contains("_PARAMETER.PV"))
        ' Saving also tells the GUIs that the client data set changed.
        Assert.Contains(lGui.Events, Function(e) e.Key = IGUIObserver.GuiManEventType.GuiManEventClientDataSetChanged)

        ' A new context keeps the loaded instance from sharing state with the saved one, so the
        ' bag is the only path for the value.
        Dim lLoaded As CExampleDtm = LoadDtm(New CDtmContext(), lBag)
        Assert.Equal(250.0F, CSng(Server(lLoaded).GetParameter("_PARAMETER.UPPER_RANGE").Value))
        ' After Load, the data state marks the instance data set as loaded.
        Assert.True(Server(lLoaded).DtmServerContext.DtmDataState.InstanceDataSetLoaded)
        Assert.Equal("Tag2", Server(lLoaded).DtmMirror.SystemTag)
    End Sub

    <Fact>
    Public Sub Load_OldFormat_MainTableBecomesMainParameters_CurrentFormatIsLeft()
        ' Old-format bag: a value under the _MAINPARAMTABLE key, plus an ordinary parameter that
        ' needs no conversion.
        Dim lBag As New Hashtable From {{"_MAINPARAMTABLE.DEVICE_TAG", "OLDTAG"}, {"_PARAMETER.MESSAGE", "Old message"}}
        Dim lDtm As CExampleDtm = LoadDtm(New CDtmContext(), lBag)
        ' Load rewrites the bag in place: the DEVICE_TAG value is copied to _MAINPARAMETER.0, and
        ' _MAINPARAMETER.1 is added as the byte 0.
        Assert.Equal("OLDTAG", lBag("_MAINPARAMETER.0"))
        Assert.Equal(CByte(0), lBag("_MAINPARAMETER.1"))
        ' The converted entry also reaches the model, and the ordinary parameter loads unchanged
        ' beside it.
        Assert.Equal("OLDTAG", Server(lDtm).GetParameter("_MAINPARAMETER.0").Value)
        Assert.Equal("Old message", Server(lDtm).GetParameter("_PARAMETER.MESSAGE").Value)

        ' An entry already in the new table stays.
        Dim lMixed As New Hashtable From {{"_MAINPARAMTABLE.DEVICE_TAG", "OLDTAG"}, {"_MAINPARAMETER.0", "NEWTAG"}}
        LoadDtm(New CDtmContext(), lMixed)
        ' When both keys are present, the new-table value "NEWTAG" wins over the old "OLDTAG".
        Assert.Equal("NEWTAG", lMixed("_MAINPARAMETER.0"))

        ' A bag of the current format is not converted.
        Dim lSaved As New Hashtable()
        Assert.True(CType(lDtm, Jigfdt.Fdt100.IDtm).Save(lSaved))
        ' Without this removal the check below could not tell whether a conversion had run.
        lSaved.Remove("_MAINPARAMETER.0")
        LoadDtm(New CDtmContext(), lSaved)
        ' Load does not add _MAINPARAMETER.0 back, so a bag saved in the current format is left as
        ' it is.
        Assert.False(lSaved.Contains("_MAINPARAMETER.0"))
    End Sub

    <Fact>
    Public Sub SetLanguage_SwitchesTheTextsOfDictionaryTranslatorAndGuis()
        Dim lContext As New CDtmContext()
        Dim lInitialized As Boolean
        Dim lDtm As CExampleDtm = StartTests.StartDtm(lContext, New FrameStandIn.CFrame(), True, lInitialized)
        Dim lGuiServer As IGUIDataServer = lDtm.DataServer
        ' Before SetLanguage, texts come back in English.
        Assert.Equal("Message", lGuiServer.GetLanguageText("Param.Message"))

        Assert.True(CType(lDtm, Jigfdt.Fdt100.IDtm).SetLanguage(1031))
        Assert.Equal("Nachricht", lGuiServer.GetLanguageText("Param.Message"))
        ' GetDictionaryTexts uses the language code it is given ("ENG") rather than the current
        ' one, and returns the key itself for an unknown key.
        Assert.Equal(New String() {"Message", "No.Such.Key"}, lGuiServer.GetDictionaryTexts("ENG", New String() {"Param.Message", "No.Such.Key"}))
        ' TryAllTranslate translates only text starting with "@", with the prefix stripped for the
        ' lookup. Without the prefix, the text comes back unchanged.
        Assert.Equal("Messbereich", Server(lDtm).TryAllTranslate("@Sep.Range"))
        Assert.Equal("Sep.Range", Server(lDtm).TryAllTranslate("Sep.Range"))
        ' One dictionary entry can hold several lines, joined with Environment.NewLine.
        Assert.Equal("Die Signatur des DTM ist ungültig." & Environment.NewLine & "Der DTM ist auf diesem System nicht lizenziert.", _
                     Server(lDtm).GetAllDictonaryText("Lic.SignaturInvalidDTMFailed"))

        Dim lText As String = "unchanged"
        ' GetTextEntry fills lText by reference for the given section, key and attribute, and
        ' returns whether the entry was found.
        Assert.True(lContext.Translator.GetTextEntry("Menu", "Open", "hint", lText))
        Assert.Equal("Öffnet die Funktion.", lText)
        Assert.True(lContext.Translator.GetTextEntry("Menu", "Open", "text", lText))
        Assert.Equal("Öffnen", lText)
        ' A missing entry returns False and leaves lText as it was, so it still holds the previous
        ' "Öffnen".
        Assert.False(lContext.Translator.GetTextEntry("Menu", "Close", Nothing, lText))
        Assert.Equal("Öffnen", lText)

        Dim lGui As New GuiStandIn.CGuiObserver("Gui1", "2")
        lGuiServer.RegisterGuiObserver(CType(0, IGUIObserver.eControlingContext), lGui)
        lDtm.DtmEvent(CRTDtmInterface.RTDtmEventType.rtLocalizationChanged)
        Assert.Contains(lGui.Events, Function(e) e.Key = IGUIObserver.GuiManEventType.LanguageChanged AndAlso CInt(e.Value) = 1031)
    End Sub

    <Fact>
    Public Sub SetLanguage_SameFrameLanguage_KeepsTheRememberedDtmLanguage()
        ' A project saved while the frame spoke German and the DTM English.
        Dim lContext As New CDtmContext()
        ' Load reads the frame and DTM language ids from these two bag keys.
        Dim lDtm As CExampleDtm = LoadDtm(lContext, New Hashtable From {{"DtmBusiness.FrameLanguageId", 1031}, {"DtmBusiness.DTMLanguageId", 1033}})
        Dim lFdtDtm As Jigfdt.Fdt100.IDtm = lDtm

        ' The frame still reports the saved frame language 1031, so the remembered DTM language
        ' 1033 is applied and English texts stay.
        Assert.True(lFdtDtm.SetLanguage(1031))
        Assert.Equal(1033, lContext.CurrentLanguageId)
        Assert.Equal("Message", Server(lDtm).GetLanguageText("Param.Message"))

        ' The runtime took the frame's language: the DTM's remembered language is applied again ...
        lContext.CurrentLanguageId = 1031
        ' Even after the runtime context was set to 1031, the same frame language makes
        ' SetLanguage restore 1033.
        Assert.True(lFdtDtm.SetLanguage(1031))
        Assert.Equal(1033, lContext.CurrentLanguageId)

        ' ... unless ProjectOpen remembered it.
        lContext.CurrentLanguageId = 1031
        ' ProjectOpen makes the DTM take the runtime's current language, 1031 here, as the one to
        ' keep.
        lDtm.DtmEvent(CRTDtmInterface.RTDtmEventType.ProjectOpen)
        Assert.True(lFdtDtm.SetLanguage(1031))
        ' After ProjectOpen, SetLanguage(1031) leaves the runtime at 1031 instead of restoring
        ' 1033.
        Assert.Equal(1031, lContext.CurrentLanguageId)

        ' Another frame language reaches the runtime and the model.
        Assert.True(lFdtDtm.SetLanguage(1033))
        ' Switching to 1033 and back to 1031 counts as a new frame language, so 1031 reaches both
        ' the runtime and the model's texts.
        Assert.True(lFdtDtm.SetLanguage(1031))
        Assert.Equal("Nachricht", Server(lDtm).GetLanguageText("Param.Message"))
    End Sub

End Class
