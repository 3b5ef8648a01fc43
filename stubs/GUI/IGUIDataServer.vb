' Stand-in for the outside assembly MIDETRA.DTM.GUI.Interface.Remoting: the data server interfaces that a GUI reaches (server, mirror, observer, function call, communicator, data state, environment).

Namespace MIDETRA.DTM.GUI.Interface.Remoting

    ''' <summary>
    ''' The data server as a GUI sees it.
    ''' </summary>
    Public Interface IGUIDataServer
        ReadOnly Property IsRemote() As Boolean
        Function StartSubServer(ByVal astrFunction As String) As IGUIDataServer
        Function OpenActiveXControlRequest(ByVal aFunctionId As String, ByVal aNodeId As String) As Boolean
        Function CloseActiveXControlRequest(ByVal astrInvokeId As String) As Boolean
        ReadOnly Property RegisteredGuiCount() As Integer
        Function RegisterGuiObserver(ByVal anContext As IGUIObserver.eControlingContext, ByVal aGuiObserver As IGUIObserver) As Boolean
        Function DeregisterGuiObserver(ByVal anContext As IGUIObserver.eControlingContext, ByVal aGuiObserver As IGUIObserver) As Boolean
        Function GetDictionaryTexts(ByVal astrDictionary As String, ByVal astrKeys() As String) As String()
        Function GetLanguageText(ByVal astrKey As String) As String
        Function GetTableEntries(ByVal astrTableName As String) As System.Collections.Hashtable
        Function GetMainTableEntries() As System.Collections.Hashtable
        Function GetHelpMenuEntries() As System.Collections.Hashtable
        Function OnTerminateGUI(ByVal abIsDeviceDataSource As Boolean, ByVal astrInvokeId As String) As Boolean
        Function DoSaveRequest() As Boolean
        Function IsDeviceDataSource() As Boolean
        ReadOnly Property Mirror() As IGUIMirror
        Function GetFunctionCall(ByVal astrFunctionCall As String) As IGUIFunctionCall
        ReadOnly Property Communicator() As IGUICommunicator
        ReadOnly Property DataState() As IGUIDataState
        ReadOnly Property DeviceState() As Integer
        ReadOnly Property ApplicationData() As IGUIApplicationArea
        ReadOnly Property IdentificationData() As IGUIIdentificationData
        Function GetRootNode() As IGUINavigationNode
        Function GetNode(ByVal aNodeId As String) As IGUINavigationNode
    End Interface

    ''' <summary>
    ''' The parameter mirror of a data server as a GUI sees it.
    ''' </summary>
    Public Interface IGUIMirror
        Function CancelReadWriteParameter(ByVal astrGuiId As String) As Boolean
        Function CyclicRefreshGroupParameter(ByVal anMilliseconds As Integer, ByVal astrGuiId As String, ByVal astrGroupId As String, ByVal astrAspect As String, ByVal aReadChilds As Boolean) As Boolean
        Function RegisterGroup(ByVal astrGroupId As String, ByVal astrAspect As String, ByVal aTrigger As IGUIObserver, ByVal abNotify As Boolean) As Boolean
        Function DeregisterGroup(ByVal astrGroupId As String, ByVal astrAspect As String, ByVal aTrigger As IGUIObserver, ByVal abNotify As Boolean) As Boolean
        Function DoParameterAction(ByVal astrGuiId As String, ByVal aParameter As IGUIParameter) As Boolean
        ReadOnly Property Environment() As IGUIAppEnvironment
        Function GetGroup(ByVal astrGroupId As String) As IGUINavigationNode
        Function GetRootGroupOfFunction(ByVal astrFuncId As String) As IGUINavigationNode
        Function PrintGroupParameter(ByVal astrFunctionCall As String, ByVal astrNodeKey As String, ByVal aPrintChilds As Boolean) As Boolean
        Function IsDatasetModifiedByGui(ByVal astrGuiId As String, ByVal astrFuncId As String) As Boolean
        Sub UpdateDataSetModified(ByVal astrFuncId As String)
        ReadOnly Property LanguageIds() As Integer()
        ReadOnly Property CurrentLanguageId() As Integer
        Sub SetCurrentLanguageId(ByVal anId As Integer)
        Function ReadGroupParameter(ByVal astrGuiId As String, ByVal astrGroupId As String, ByVal astrAspect As String, ByVal aReadChilds As Boolean) As Boolean
        Function WriteGroupParameter(ByVal astrGuiId As String, ByVal astrGroupId As String, ByVal astrAspect As String, ByVal aWriteChilds As Boolean) As Boolean
        Sub RestoreRecorded(ByVal astrInvokeId As String)
        Sub StopRecording(ByVal astrInvokeId As String)
        Function EditParameter(ByVal astrInvokeId As String, ByVal aParameter As IGUIParameter, ByVal aValue As String) As Boolean
        ReadOnly Property UserLevel() As Integer
        ReadOnly Property UserRole() As MIDETRA.DTM.GUI.Interface.UserRoleStates
        Function IsValidActiveXFunctionCall(ByVal aFunctionCall As String) As Boolean
        Function GetParameter(ByVal astrName As String) As IGUIParameter
        Function IsFunctionPrintable(ByVal aFunctionCall As String) As Boolean
    End Interface

    ''' <summary>
    ''' A GUI that listens to the events of a data server.
    ''' </summary>
    Public Interface IGUIObserver

        ''' <summary>
        ''' The events sent to the GUIs. Names that mean the same share one value.
        ''' </summary>
        Enum GuiManEventType
            GuiManEventDataModification
            GuiManEventProcessProgress
            GuiManEventLogModification
            GuiManEventStateModification
            GuiManEventClientDataSetChanged
            GuiManEventSelectSubNode
            CommunicationInProgress
            OnlineCommunication
            CommunicationOnline
            CommunicationOffline
            CommunicationNetwork
            DataSetChanged
            DataUpload
            DataDownload
            ConfigurationLoaded
            FdtConfigurationLoaded
            LanguageChanged
            RestoreData
            ApplicationFailed
            ApplicationClosed
            DtmExit
            DoneReadGroupParameter
            DoneReadGroupParameterCyclic
            DoneStartReadGroupParameterCyclic
            DoneWriteGroupParameter
            DoneWriteParameter
            DoneWriteParameterList
            CancleReadWriteParameter
            gmeBack
            gmeBackDefault
            gmeProcessTriggers
            gmeCommunicationInProgress = CommunicationInProgress
        End Enum

        ''' <summary>
        ''' The context in which an observer registers; 0 is the plain GUI context.
        ''' </summary>
        Enum eControlingContext
            bcEmu = 1
        End Enum

        Function GUIEvent(ByVal aEvent As GuiManEventType, Optional ByVal aEventParameter As Object = Nothing) As Boolean
        ReadOnly Property InvokeId() As String
        ReadOnly Property FunctionId() As String
        Function Release() As Integer
    End Interface

    ''' <summary>
    ''' A function call as a GUI sees it.
    ''' </summary>
    Public Interface IGUIFunctionCall
        ReadOnly Property FunctionId() As Integer
        ReadOnly Property NodeId() As Integer
        ReadOnly Property IsOnline() As Boolean
        Function CreateXML(ByVal aRtContext As MIDETRA.DTM.FDT.Runtime.CRTContext) As String
        Sub ReleaseAssociatedInformation(ByVal aRtContext As MIDETRA.DTM.FDT.Runtime.CRTContext)
    End Interface

    ''' <summary>
    ''' The communication of a data server as a GUI sees it.
    ''' </summary>
    Public Interface IGUICommunicator
        ReadOnly Property CommState() As ConnectionStates
        ReadOnly Property CommunicationInProgressState() As CommunicationInProgressStates
        ReadOnly Property IsFdtCommunication() As Boolean
        ReadOnly Property Disturbed() As Boolean
        Sub SetDisturbed(ByVal abValue As Boolean)
        Function OpenConnection() As Boolean
        Sub CloseConnection()
        Function EvaluateTransactionResults(ByVal aTransGroup As MIDETRA.DTM.FDT.Runtime.CRTTransactionGroup) As MIDETRA.DTM.Model.CommunicationModel.CCommandList.eTransResult
    End Interface

    ''' <summary>
    ''' The state of the data set as a GUI sees it.
    ''' </summary>
    Public Interface IGUIDataState
        ReadOnly Property DataSourceState() As DataSourceStates
        ReadOnly Property InstanceDataSetState() As InstanceDataSetStates
        ReadOnly Property IsForeignLocked() As Boolean
        Function LockData(ByVal aClientFunctionId As String) As Boolean
        Function UnlockData(ByVal aClientFunctionId As String) As Boolean
    End Interface

    ''' <summary>
    ''' The identification lines and images that a GUI shows for the device.
    ''' </summary>
    Public Interface IGUIIdentificationData
        ReadOnly Property Line1Text() As String
        ReadOnly Property Line2Text() As String
        ReadOnly Property Line3Text() As String
        ReadOnly Property CompanyImagePath() As String
        ReadOnly Property DeviceImagePath() As String
        ReadOnly Property CompanyImageUrlPath() As String
        ReadOnly Property DeviceImageUrlPath() As String
    End Interface

    ''' <summary>
    ''' The application data that a GUI uses to paint parameters and values.
    ''' </summary>
    Public Interface IGUIApplicationArea
        ReadOnly Property ParameterImageList() As System.Collections.Hashtable
        ReadOnly Property ValueImageList() As System.Collections.Hashtable
        ReadOnly Property ShowInvisibleParameter() As Boolean
    End Interface

    ''' <summary>
    ''' The application environment as a GUI sees it.
    ''' </summary>
    Public Interface IGUIAppEnvironment
        ReadOnly Property ApplicationPath() As String
        Function GetConfigValue(ByVal aKey As String, ByVal aDefaultValue As Object) As Object
        Function DisplayMessage(ByVal aMsgText As String, Optional ByVal aTitle As String = Nothing, Optional ByVal aButtons As System.Windows.Forms.MessageBoxButtons = System.Windows.Forms.MessageBoxButtons.OK, Optional ByVal aIcon As System.Windows.Forms.MessageBoxIcon = System.Windows.Forms.MessageBoxIcon.Exclamation, Optional ByVal aDefButton As System.Windows.Forms.MessageBoxDefaultButton = System.Windows.Forms.MessageBoxDefaultButton.Button1, Optional ByVal aHelpFile As String = Nothing, Optional ByVal aHelpContext As String = Nothing) As System.Windows.Forms.DialogResult
        Sub LogErrorMessage(ByVal aMsgText As String)
        ReadOnly Property PrivateDialogEnabled() As Boolean
        ReadOnly Property AppropriateGuiLabel() As String
    End Interface

End Namespace
