' Wraps the server-side GUI data objects (data server, data state, function call, identification
' data, mirror and navigation node) in CRemoteStub subclasses so they can be reached over a
' remoting channel. Each stub keeps the wrapped object in one field, which its constructor sets,
' and reports it as DispatchInterface. Nearly every interface member is passed straight through to
' that object. The data server, mirror and navigation node stubs also override CreatorTable. That
' table maps an interface type to a factory which reads string arguments and wraps the matching
' sub-object in a fresh stub, giving a chain from the data server down to mirrors, nodes and node
' items. Observers passed in are first converted with CRemoteObserver.TryCreateFromStub using the
' stub's ChannelId, and a failed conversion returns False without reaching the wrapped object.
Imports MIDETRA.DTM.GUI.Interface
Imports MIDETRA.DTM.GUI.Interface.Remoting
Imports MIDETRA.DTM.Remoting

Namespace Remoting

    ''' <summary>
    ''' ComVisible(False) keeps this stub out of COM type export. The class implements
    ''' IGUIDataServer by forwarding to m_DataServer, and it adds a creator table for handing out
    ''' stubs of its sub-objects.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)> _
    Public Class CRemoteDataServer
        Inherits CRemoteStub
        Implements IGUIDataServer

        ''' <summary>
        ''' Each TItem pairs an interface type with a factory that takes string arguments. Only
        ''' CreateServer and CreateFunctionCall read astrArgs(0); the other factories ignore the
        ''' array. The table is an instance field initializer, so VB builds it before the
        ''' constructor body assigns m_DataServer. This is harmless because the delegates read
        ''' m_DataServer only when they are invoked, not when the table is created.
        ''' </summary>
        Private m_CreatorTable() As TItem = _
         { _
          New TItem(GetType(IGUIDataServer), AddressOf CreateServer), _
          New TItem(GetType(IGUIMirror), AddressOf CreateMirror), _
          New TItem(GetType(IGUIFunctionCall), AddressOf CreateFunctionCall), _
          New TItem(GetType(IGUICommunicator), AddressOf CreateCommunicator), _
          New TItem(GetType(IGUIDataState), AddressOf CreateDataState), _
          New TItem(GetType(IGUIApplicationArea), AddressOf CreateApplicationArea), _
          New TItem(GetType(IGUIIdentificationData), AddressOf CreateIdentificationData) _
         }


        ''' <summary>
        ''' Nothing here checks the constructor argument for Nothing. With a Nothing server, every
        ''' forwarding member below would throw NullReferenceException, and only IsRemote would
        ''' still work.
        ''' </summary>
        Private m_DataServer As IGUIDataServer = Nothing
        Public Sub New(ByVal aDataServer As IGUIDataServer)
            m_DataServer = aDataServer
        End Sub


        ''' <summary>
        ''' astrArgs(0) is used as the function name for StartSubServer. The returned sub-server is
        ''' wrapped in a new CRemoteDataServer, so it gets its own creator table. An empty array
        ''' raises IndexOutOfRangeException, which is not caught here.
        ''' </summary>
        Private Function CreateServer(ByVal astrArgs() As String) As CRemoteStub
            Return New CRemoteDataServer(m_DataServer.StartSubServer(astrArgs(0)))
        End Function

        ''' <summary>
        ''' Each call builds a new stub around whatever Mirror the server returns at that moment. No
        ''' instance is cached, so two requests give two distinct CRemoteMirror objects.
        ''' </summary>
        Private Function CreateMirror(ByVal astrArgs() As String) As CRemoteStub
            Return New CRemoteMirror(m_DataServer.Mirror)
        End Function

        ''' <summary>
        ''' The function-call name comes from astrArgs(0). For example, {"F1"} wraps
        ''' m_DataServer.GetFunctionCall("F1"). Any extra elements are ignored.
        ''' </summary>
        Private Function CreateFunctionCall(ByVal astrArgs() As String) As CRemoteStub
            Return New CRemoteFunctionCall(m_DataServer.GetFunctionCall(astrArgs(0)))
        End Function

        ''' <summary>
        ''' This factory and the next three ignore their arguments and wrap the current value of the
        ''' matching server property. None of them checks for a Nothing result before wrapping it.
        ''' </summary>
        Private Function CreateCommunicator(ByVal astrArgs() As String) As CRemoteStub
            Return New CRemoteCommunicator(m_DataServer.Communicator)
        End Function

        Private Function CreateDataState(ByVal astrArgs() As String) As CRemoteStub
            Return New CRemoteDataState(m_DataServer.DataState)
        End Function

        Private Function CreateApplicationArea(ByVal astrArgs() As String) As CRemoteStub
            Return New CRemoteApplicationArea(m_DataServer.ApplicationData)
        End Function

        Private Function CreateIdentificationData(ByVal astrArgs() As String) As CRemoteStub
            Return New CRemoteIdentificationData(m_DataServer.IdentificationData)
        End Function

        ''' <summary>
        ''' Returns the same array instance on every call. Any change to its entries would therefore
        ''' affect all later lookups made on this stub.
        ''' </summary>
        Protected Overrides ReadOnly Property CreatorTable() As CRemoteStub.TItem()
            Get
                Return m_CreatorTable
            End Get
        End Property

        ''' <summary>
        ''' Exposes the wrapped server rather than the stub itself, so the base class sees the real
        ''' object behind the remoting wrapper.
        ''' </summary>
        Public Overrides ReadOnly Property DispatchInterface() As Object
            Get
                Return m_DataServer
            End Get
        End Property

        ''' <summary>
        ''' This is the one member in this class that does not forward. It returns a constant True,
        ''' so callers that query through this stub always see True, whatever the wrapped server
        ''' would report.
        ''' </summary>
        Public ReadOnly Property IsRemote() As Boolean Implements IGUIDataServer.IsRemote
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' Returns the raw sub-server without wrapping it, unlike CreateServer, which puts the same
        ''' call's result inside a new CRemoteDataServer.
        ''' </summary>
        Public Function StartSubServer(ByVal astrFunction As String) As IGUIDataServer Implements IGUIDataServer.StartSubServer
            Return m_DataServer.StartSubServer(astrFunction)
        End Function

        Public Function OpenActiveXControlRequest(ByVal aFunctionId As String, ByVal aNodeId As String) As Boolean Implements IGUIDataServer.OpenActiveXControlRequest
            Return m_DataServer.OpenActiveXControlRequest(aFunctionId, aNodeId)
        End Function

        Public Function CloseActiveXControlRequest(ByVal astrInvokeId As String) As Boolean Implements IGUIDataServer.CloseActiveXControlRequest
            Return m_DataServer.CloseActiveXControlRequest(astrInvokeId)
        End Function

        Public ReadOnly Property RegisteredGuiCount() As Integer Implements IGUIDataServer.RegisteredGuiCount
            Get
                Return m_DataServer.RegisteredGuiCount
            End Get
        End Property

        ''' <summary>
        ''' The incoming observer is converted with this stub's ChannelId before it is registered.
        ''' If TryCreateFromStub yields Nothing, the method returns False and the server never sees
        ''' the registration attempt. Otherwise the server's own result is returned unchanged.
        ''' </summary>
        Public Function RegisterGuiObserver(ByVal anContext As IGUIObserver.eControlingContext, _
                                            ByVal aGuiObserver As IGUIObserver) As Boolean Implements IGUIDataServer.RegisterGuiObserver
            Dim lObserver As IGUIObserver = CRemoteObserver.TryCreateFromStub(aGuiObserver, ChannelId)
            If lObserver Is Nothing Then Return False
            Return m_DataServer.RegisterGuiObserver(anContext, lObserver)
        End Function

        ''' <summary>
        ''' Uses the same conversion as RegisterGuiObserver, so the server receives the same kind of
        ''' converted observer in both calls. A failed conversion likewise returns False without
        ''' contacting the server.
        ''' </summary>
        Public Function DeregisterGuiObserver(ByVal anContext As IGUIObserver.eControlingContext, ByVal aGuiObserver As IGUIObserver) As Boolean Implements IGUIDataServer.DeregisterGuiObserver
            Dim lObserver As IGUIObserver = CRemoteObserver.TryCreateFromStub(aGuiObserver, ChannelId)
            If lObserver Is Nothing Then Return False
            Return m_DataServer.DeregisterGuiObserver(anContext, lObserver)
        End Function

        ''' <summary>
        ''' Both the dictionary name and the key array are passed through unchanged. The returned
        ''' array comes straight from the server.
        ''' </summary>
        Public Function GetDictionaryTexts(ByVal astrDictionary As String, ByVal astrKeys() As String) As String() Implements IGUIDataServer.GetDictionaryTexts
            Return m_DataServer.GetDictionaryTexts(astrDictionary, astrKeys)
        End Function

        Public Function GetLanguageText(ByVal astrKey As String) As String Implements IGUIDataServer.GetLanguageText
            Return m_DataServer.GetLanguageText(astrKey)
        End Function

        ''' <summary>
        ''' The Hashtable returned by the server is handed back as-is, and the next two methods do
        ''' the same. No stub is created around these results.
        ''' </summary>
        Public Function GetTableEntries(ByVal astrTableName As String) As Collections.Hashtable Implements IGUIDataServer.GetTableEntries
            Return m_DataServer.GetTableEntries(astrTableName)
        End Function

        Public Function GetMainTableEntries() As Collections.Hashtable Implements IGUIDataServer.GetMainTableEntries
            Return m_DataServer.GetMainTableEntries
        End Function

        Public Function GetHelpMenuEntries() As Collections.Hashtable Implements IGUIDataServer.GetHelpMenuEntries
            Return m_DataServer.GetHelpMenuEntries
        End Function

        ''' <summary>
        ''' The device-data-source flag and invoke id go straight to the server. The Boolean result
        ''' is whatever the server reports.
        ''' </summary>
        Public Function OnTerminateGUI(ByVal abIsDeviceDataSource As Boolean, ByVal astrInvokeId As String) As Boolean Implements IGUIDataServer.OnTerminateGUI
            Return m_DataServer.OnTerminateGUI(abIsDeviceDataSource, astrInvokeId)
        End Function

        Public Function DoSaveRequest() As Boolean Implements IGUIDataServer.DoSaveRequest
            Return m_DataServer.DoSaveRequest
        End Function

        Public Function IsDeviceDataSource() As Boolean Implements IGUIDataServer.IsDeviceDataSource
            Return m_DataServer.IsDeviceDataSource
        End Function

        ''' <summary>
        ''' Returns the unwrapped mirror. A stub around the mirror is produced only through the
        ''' creator table entry for IGUIMirror.
        ''' </summary>
        Public ReadOnly Property Mirror() As IGUIMirror Implements IGUIDataServer.Mirror
            Get
                Return m_DataServer.Mirror
            End Get
        End Property

        ''' <summary>
        ''' Returns the raw function-call object. CreateFunctionCall is the route that wraps the
        ''' same lookup in a CRemoteFunctionCall.
        ''' </summary>
        Public Function GetFunctionCall(ByVal astrFunctionCall As String) As IGUIFunctionCall Implements IGUIDataServer.GetFunctionCall
            Return m_DataServer.GetFunctionCall(astrFunctionCall)
        End Function

        Public ReadOnly Property Communicator() As IGUICommunicator Implements IGUIDataServer.Communicator
            Get
                Return m_DataServer.Communicator
            End Get
        End Property

        Public ReadOnly Property DataState() As IGUIDataState Implements IGUIDataServer.DataState
            Get
                Return m_DataServer.DataState
            End Get
        End Property

        Public ReadOnly Property DeviceState() As Integer Implements IGUIDataServer.DeviceState
            Get
                Return m_DataServer.DeviceState
            End Get
        End Property

        Public ReadOnly Property ApplicationData() As IGUIApplicationArea Implements IGUIDataServer.ApplicationData
            Get
                Return m_DataServer.ApplicationData
            End Get
        End Property

        Public ReadOnly Property IdentificationData() As IGUIIdentificationData Implements IGUIDataServer.IdentificationData
            Get
                Return m_DataServer.IdentificationData
            End Get
        End Property

        ''' <summary>
        ''' Both node lookups return raw navigation nodes. The only CRemoteNavigationNode objects
        ''' built in this code come from the mirror and node creator tables.
        ''' </summary>
        Public Function GetRootNode() As IGUINavigationNode Implements IGUIDataServer.GetRootNode
            Return m_DataServer.GetRootNode
        End Function

        Public Function GetNode(ByVal aNodeId As String) As IGUINavigationNode Implements IGUIDataServer.GetNode
            Return m_DataServer.GetNode(aNodeId)
        End Function

    End Class

    ''' <summary>
    ''' A pure forwarding stub around IGUIDataState. It does not override CreatorTable, so it offers
    ''' no factories for sub-objects.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)> _
    Public Class CRemoteDataState
        Inherits CRemoteStub
        Implements IGUIDataState

        Private m_DataState As IGUIDataState = Nothing
        Public Sub New(ByVal aDataState As IGUIDataState)
            m_DataState = aDataState
        End Sub

        Public Overrides ReadOnly Property DispatchInterface() As Object
            Get
                Return m_DataState
            End Get
        End Property

        Public ReadOnly Property DataSourceState() As DataSourceStates Implements IGUIDataState.DataSourceState
            Get
                Return m_DataState.DataSourceState
            End Get
        End Property

        Public ReadOnly Property InstanceDataSetState() As InstanceDataSetStates Implements IGUIDataState.InstanceDataSetState
            Get
                Return m_DataState.InstanceDataSetState
            End Get
        End Property

        Public ReadOnly Property IsForeignLocked() As Boolean Implements IGUIDataState.IsForeignLocked
            Get
                Return m_DataState.IsForeignLocked
            End Get
        End Property

        ''' <summary>
        ''' The client function id is forwarded unchanged. Any pairing between a LockData call and a
        ''' later UnlockData call is left entirely to the wrapped data state.
        ''' </summary>
        Public Function LockData(ByVal aClientFunctionId As String) As Boolean Implements IGUIDataState.LockData
            Return m_DataState.LockData(aClientFunctionId)
        End Function

        Public Function UnlockData(ByVal aClientFunctionId As String) As Boolean Implements IGUIDataState.UnlockData
            Return m_DataState.UnlockData(aClientFunctionId)
        End Function

    End Class

    ''' <summary>
    ''' A forwarding stub for a single function call. It has no creator table of its own and only
    ''' passes ids, the online flag and runtime-context calls through.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)> _
    Public Class CRemoteFunctionCall
        Inherits CRemoteStub
        Implements IGUIFunctionCall

        Private m_FunctionCall As IGUIFunctionCall = Nothing
        Public Sub New(ByVal aFunctionCall As IGUIFunctionCall)
            m_FunctionCall = aFunctionCall
        End Sub

        Public Overrides ReadOnly Property DispatchInterface() As Object
            Get
                Return m_FunctionCall
            End Get
        End Property

        Public ReadOnly Property FunctionId() As Integer Implements IGUIFunctionCall.FunctionId
            Get
                Return m_FunctionCall.FunctionId
            End Get
        End Property

        Public ReadOnly Property NodeId() As Integer Implements IGUIFunctionCall.NodeId
            Get
                Return m_FunctionCall.NodeId
            End Get
        End Property

        Public ReadOnly Property IsOnline() As Boolean Implements IGUIFunctionCall.IsOnline
            Get
                Return m_FunctionCall.IsOnline
            End Get
        End Property

        ''' <summary>
        ''' The runtime context object goes straight to the wrapped function call. The XML string it
        ''' returns is passed back without change.
        ''' </summary>
        Public Function CreateXML(ByVal aRtContext As FDT.Runtime.CRTContext) As String Implements IGUIFunctionCall.CreateXML
            Return m_FunctionCall.CreateXML(aRtContext)
        End Function

        Public Sub ReleaseAssociatedInformation(ByVal aRtContext As FDT.Runtime.CRTContext) Implements IGUIFunctionCall.ReleaseAssociatedInformation
            m_FunctionCall.ReleaseAssociatedInformation(aRtContext)
        End Sub

    End Class

    ''' <summary>
    ''' Forwards the seven read-only text and image-path properties of the identification data.
    ''' There is no creator table, so this stub never hands out further stubs.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)> _
    Public Class CRemoteIdentificationData
        Inherits CRemoteStub
        Implements IGUIIdentificationData

        Private m_IdentificationData As IGUIIdentificationData = Nothing
        Public Sub New(ByVal aIdentificationData As IGUIIdentificationData)
            m_IdentificationData = aIdentificationData
        End Sub

        Public Overrides ReadOnly Property DispatchInterface() As Object
            Get
                Return m_IdentificationData
            End Get
        End Property

        Public ReadOnly Property CompanyImagePath() As String Implements IGUIIdentificationData.CompanyImagePath
            Get
                Return m_IdentificationData.CompanyImagePath
            End Get
        End Property

        Public ReadOnly Property DeviceImagePath() As String Implements IGUIIdentificationData.DeviceImagePath
            Get
                Return m_IdentificationData.DeviceImagePath
            End Get
        End Property

        Public ReadOnly Property Line1Text() As String Implements IGUIIdentificationData.Line1Text
            Get
                Return m_IdentificationData.Line1Text
            End Get
        End Property

        Public ReadOnly Property Line2Text() As String Implements IGUIIdentificationData.Line2Text
            Get
                Return m_IdentificationData.Line2Text
            End Get
        End Property

        Public ReadOnly Property Line3Text() As String Implements IGUIIdentificationData.Line3Text
            Get
                Return m_IdentificationData.Line3Text
            End Get
        End Property

        Public ReadOnly Property CompanyImageUrlPath() As String Implements IGUIIdentificationData.CompanyImageUrlPath
            Get
                Return m_IdentificationData.CompanyImageUrlPath
            End Get
        End Property

        Public ReadOnly Property DeviceImageUrlPath() As String Implements IGUIIdentificationData.DeviceImageUrlPath
            Get
                Return m_IdentificationData.DeviceImageUrlPath
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Stub for IGUIMirror. Its creator table can hand out navigation-node, environment and
    ''' parameter stubs. Observers passed to RegisterGroup and DeregisterGroup are converted before
    ''' they reach the mirror, and parameters are converted through
    ''' CRemoteParameter.GetProxyInterface.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)> _
    Public Class CRemoteMirror
        Inherits CRemoteStub
        Implements IGUIMirror

        ''' <summary>
        ''' The navigation-node factory reads a selector name from astrArgs(0) and an id from
        ''' astrArgs(1). The parameter factory needs exactly one argument, and the environment
        ''' factory ignores its arguments.
        ''' </summary>
        Private m_CreatorTable() As TItem = _
         { _
          New TItem(GetType(IGUINavigationNode), AddressOf CreateNavigationNode), _
          New TItem(GetType(IGUIAppEnvironment), AddressOf CreateAppEnvironment), _
          New TItem(GetType(IGUIParameter), AddressOf CreateParameter) _
         }


        Private m_Mirror As IGUIMirror = Nothing
        Public Sub New(ByVal aMirror As IGUIMirror)
            m_Mirror = aMirror
        End Sub

        ''' <summary>
        ''' The selector in astrArgs(0) chooses the mirror call. For example, {"GetGroup", "G1"}
        ''' calls m_Mirror.GetGroup("G1"), and {"GetRootGroupOfFunction", "F1"} calls
        ''' GetRootGroupOfFunction("F1"). Any other selector leaves the node as Nothing. A Nothing
        ''' node, whether from that case or from the mirror, makes the method return Nothing instead
        ''' of a wrapped stub. A matching selector with a one-element array throws
        ''' IndexOutOfRangeException.
        ''' </summary>
        Private Function CreateNavigationNode(ByVal astrArgs() As String) As CRemoteStub
            Dim lNavigationNode As IGUINavigationNode = Nothing

            If astrArgs(0) = "GetGroup" Then
                lNavigationNode = m_Mirror.GetGroup(astrArgs(1))
            ElseIf astrArgs(0) = "GetRootGroupOfFunction" Then
                lNavigationNode = m_Mirror.GetRootGroupOfFunction(astrArgs(1))
            End If

            If lNavigationNode Is Nothing Then Return Nothing
            Return New CRemoteNavigationNode(lNavigationNode)
        End Function

        ''' <summary>
        ''' Arguments are ignored. Each call wraps the mirror's current Environment in a new
        ''' CRemoteAppEnvironment.
        ''' </summary>
        Private Function CreateAppEnvironment(ByVal astrArgs() As String) As CRemoteStub
            Return New CRemoteAppEnvironment(m_Mirror.Environment)
        End Function

        ''' <summary>
        ''' The length check allows only arrays with exactly one element. {"P"} proceeds to
        ''' GetParameter("P"), while {} or {"P", "x"} returns Nothing before the mirror is
        ''' consulted.
        ''' </summary>
        Private Function CreateParameter(ByVal astrArgs() As String) As CRemoteStub
            If astrArgs.Length <> 1 Then Return Nothing

            Return New CRemoteParameter(m_Mirror.GetParameter(astrArgs(0)))
        End Function

        Protected Overrides ReadOnly Property CreatorTable() As CRemoteStub.TItem()
            Get
                Return m_CreatorTable
            End Get
        End Property

        Public Overrides ReadOnly Property DispatchInterface() As Object
            Get
                Return m_Mirror
            End Get
        End Property

        Public Function CancelReadWriteParameter(ByVal astrGuiId As String) As Boolean Implements IGUIMirror.CancelReadWriteParameter
            Return m_Mirror.CancelReadWriteParameter(astrGuiId)
        End Function

        ''' <summary>
        ''' The refresh interval in milliseconds and the other arguments reach the mirror unchanged.
        ''' No range check on anMilliseconds is made in this stub.
        ''' </summary>
        Public Function CyclicRefreshGroupParameter(ByVal anMilliseconds As Integer, ByVal astrGuiId As String, ByVal astrGroupId As String, ByVal astrAspect As String, ByVal aReadChilds As Boolean) As Boolean Implements IGUIMirror.CyclicRefreshGroupParameter
            Return m_Mirror.CyclicRefreshGroupParameter(anMilliseconds, astrGuiId, astrGroupId, astrAspect, aReadChilds)
        End Function

        ''' <summary>
        ''' The trigger observer is converted with this stub's ChannelId. If the conversion fails,
        ''' the method returns False and the mirror is never called.
        ''' </summary>
        Public Function DeregisterGroup(ByVal astrGroupId As String, ByVal astrAspect As String, ByVal aTrigger As IGUIObserver, ByVal abNotify As Boolean) As Boolean Implements IGUIMirror.DeregisterGroup
            Dim lTrigger As IGUIObserver = CRemoteObserver.TryCreateFromStub(aTrigger, ChannelId)
            If lTrigger Is Nothing Then Return False
            Return m_Mirror.DeregisterGroup(astrGroupId, astrAspect, lTrigger, abNotify)
        End Function

        ''' <summary>
        ''' The parameter is converted as in EditParameter before it reaches the mirror.
        ''' </summary>
        Public Function DoParameterAction(ByVal astrGuiId As String, ByVal aParameter As IGUIParameter) As Boolean Implements IGUIMirror.DoParameterAction
            Return m_Mirror.DoParameterAction(astrGuiId, CRemoteParameter.GetProxyInterface(aParameter))
        End Function

        Public ReadOnly Property Environment() As IGUIAppEnvironment Implements IGUIMirror.Environment
            Get
                Return m_Mirror.Environment
            End Get
        End Property

        ''' <summary>
        ''' Returns the raw node, whereas CreateNavigationNode wraps the same GetGroup call in a
        ''' CRemoteNavigationNode when its selector is "GetGroup".
        ''' </summary>
        Public Function GetGroup(ByVal astrGroupId As String) As IGUINavigationNode Implements IGUIMirror.GetGroup
            Return m_Mirror.GetGroup(astrGroupId)
        End Function

        Public Function GetRootGroupOfFunction(ByVal astrFuncId As String) As IGUINavigationNode Implements IGUIMirror.GetRootGroupOfFunction
            Return m_Mirror.GetRootGroupOfFunction(astrFuncId)
        End Function

        Public Function PrintGroupParameter(ByVal astrFunctionCall As String, ByVal astrNodeKey As String, ByVal aPrintChilds As Boolean) As Boolean Implements IGUIMirror.PrintGroupParameter
            Return m_Mirror.PrintGroupParameter(astrFunctionCall, astrNodeKey, aPrintChilds)
        End Function

        ''' <summary>
        ''' Both ids pass through unchanged, and the mirror alone decides whether the dataset counts
        ''' as modified.
        ''' </summary>
        Public Function IsDatasetModifiedByGui(ByVal astrGuiId As String, ByVal astrFuncId As String) As Boolean Implements IGUIMirror.IsDatasetModifiedByGui
            Return m_Mirror.IsDatasetModifiedByGui(astrGuiId, astrFuncId)
        End Function

        Public Sub UpdateDataSetModified(ByVal astrFuncId As String) Implements IGUIMirror.UpdateDataSetModified
            m_Mirror.UpdateDataSetModified(astrFuncId)
        End Sub

        Public ReadOnly Property LanguageIds() As Integer() Implements IGUIMirror.LanguageIds
            Get
                Return m_Mirror.LanguageIds
            End Get
        End Property

        Public ReadOnly Property CurrentLanguageId() As Integer Implements IGUIMirror.CurrentLanguageId
            Get
                Return m_Mirror.CurrentLanguageId
            End Get
        End Property

        ''' <summary>
        ''' The id is forwarded without checking it against LanguageIds. Any validation is left to
        ''' the wrapped mirror.
        ''' </summary>
        Public Sub SetCurrentLanguageId(ByVal anId As Integer) Implements IGUIMirror.SetCurrentLanguageId
            m_Mirror.SetCurrentLanguageId(anId)
        End Sub

        Public Function ReadGroupParameter(ByVal astrGuiId As String, ByVal astrGroupId As String, ByVal astrAspect As String, ByVal aReadChilds As Boolean) As Boolean Implements IGUIMirror.ReadGroupParameter
            Return m_Mirror.ReadGroupParameter(astrGuiId, astrGroupId, astrAspect, aReadChilds)
        End Function

        ''' <summary>
        ''' Uses the same observer conversion as DeregisterGroup, so a group registered through this
        ''' stub can be deregistered through it as well. A failed conversion returns False.
        ''' </summary>
        Public Function RegisterGroup(ByVal astrGroupId As String, ByVal astrAspect As String, ByVal aTrigger As IGUIObserver, ByVal abNotify As Boolean) As Boolean Implements IGUIMirror.RegisterGroup
            Dim lTrigger As IGUIObserver = CRemoteObserver.TryCreateFromStub(aTrigger, ChannelId)
            If lTrigger Is Nothing Then Return False
            Return m_Mirror.RegisterGroup(astrGroupId, astrAspect, lTrigger, abNotify)
        End Function

        ''' <summary>
        ''' RestoreRecorded and StopRecording are both keyed by invoke id and forwarded as-is. Any
        ''' required order between them is kept by the mirror.
        ''' </summary>
        Public Sub RestoreRecorded(ByVal astrInvokeId As String) Implements IGUIMirror.RestoreRecorded
            m_Mirror.RestoreRecorded(astrInvokeId)
        End Sub

        Public Function EditParameter(ByVal astrInvokeId As String, ByVal aParameter As IGUIParameter, ByVal aValue As String) As Boolean Implements IGUIMirror.EditParameter
            ' The parameter is converted through CRemoteParameter.GetProxyInterface before it
            ' reaches the mirror, as in DoParameterAction.
            Return m_Mirror.EditParameter(astrInvokeId, CRemoteParameter.GetProxyInterface(aParameter), aValue)
        End Function

        Public Sub StopRecording(ByVal astrInvokeId As String) Implements IGUIMirror.StopRecording
            m_Mirror.StopRecording(astrInvokeId)
        End Sub

        Public ReadOnly Property UserLevel() As Integer Implements IGUIMirror.UserLevel
            Get
                Return m_Mirror.UserLevel
            End Get
        End Property

        Public ReadOnly Property UserRole() As UserRoleStates Implements IGUIMirror.UserRole
            Get
                Return m_Mirror.UserRole
            End Get
        End Property

        Public Function WriteGroupParameter(ByVal astrGuiId As String, ByVal astrGroupId As String, ByVal astrAspect As String, ByVal aWriteChilds As Boolean) As Boolean Implements IGUIMirror.WriteGroupParameter
            Return m_Mirror.WriteGroupParameter(astrGuiId, astrGroupId, astrAspect, aWriteChilds)
        End Function

        Public Function IsValidActiveXFunctionCall(ByVal aFunctionCall As String) As Boolean Implements IGUIMirror.IsValidActiveXFunctionCall
            Return m_Mirror.IsValidActiveXFunctionCall(aFunctionCall)
        End Function

        ''' <summary>
        ''' Returns the raw parameter. CreateParameter wraps the same lookup in a CRemoteParameter
        ''' once its one-argument check passes.
        ''' </summary>
        Public Function GetParameter(ByVal astrName As String) As IGUIParameter Implements IGUIMirror.GetParameter
            Return m_Mirror.GetParameter(astrName)
        End Function

        Public Function IsFunctionPrintable(ByVal aFunctionCall As String) As Boolean Implements IGUIMirror.IsFunctionPrintable
            Return m_Mirror.IsFunctionPrintable(aFunctionCall)
        End Function

    End Class

    ''' <summary>
    ''' Stub for a single navigation node. Its creator table can hand out stubs for child nodes, the
    ''' environment, external controls and node items. Everything else forwards to m_NavigationNode,
    ''' and the node-level results below are returned unwrapped.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)> _
    Public Class CRemoteNavigationNode
        Inherits CRemoteStub
        Implements IGUINavigationNode

        ''' <summary>
        ''' Factory arguments: the child-node factory reads its index from astrArgs(1), while the
        ''' external-control factory and the node-item factory read astrArgs(0). The environment
        ''' factory ignores its arguments.
        ''' </summary>
        Private m_CreatorTable() As TItem = _
         { _
          New TItem(GetType(IGUINavigationNode), AddressOf CreateNavigationNode), _
          New TItem(GetType(IGUIAppEnvironment), AddressOf CreateAppEnvironment), _
          New TItem(GetType(IDtmExternalControl), AddressOf CreateExternalControl), _
          New TItem(GetType(IGUINodeItem), AddressOf CreateNodeItem) _
         }


        Private m_NavigationNode As IGUINavigationNode = Nothing
        Public Sub New(ByVal aNavigationNode As IGUINavigationNode)
            m_NavigationNode = aNavigationNode
        End Sub

        ''' <summary>
        ''' The child index comes from astrArgs(1) and is converted with CInt, so "2" and "2.0" both
        ''' select child 2, and astrArgs(0) is ignored. Any exception is caught and turned into
        ''' Nothing. This covers an array shorter than two elements, a non-numeric string and a
        ''' failing ChildNode lookup.
        ''' </summary>
        Private Function CreateNavigationNode(ByVal astrArgs() As String) As CRemoteStub
            Try
                Dim lIndex As Integer = CInt(astrArgs(1))
                Return New CRemoteNavigationNode(m_NavigationNode.ChildNode(lIndex))
            Catch lException As Exception
                Return Nothing
            End Try
        End Function

        Private Function CreateAppEnvironment(ByVal astrArgs() As String) As CRemoteStub
            Return New CRemoteAppEnvironment(m_NavigationNode.Environment)
        End Function

        ''' <summary>
        ''' The control name is read from astrArgs(0). The DirectCast throws InvalidCastException if
        ''' the returned control does not implement IDtmExternalControl. No Try block is used here,
        ''' so that exception, or an IndexOutOfRangeException for an empty array, propagates to the
        ''' caller. A Nothing control is wrapped as it is.
        ''' </summary>
        Private Function CreateExternalControl(ByVal astrArgs() As String) As CRemoteStub
            Dim lExternalControl As IDtmExternalControl = _
             DirectCast(m_NavigationNode.GetExternalControl(astrArgs(0)), IDtmExternalControl)

            Return New CRemoteExternalControl(lExternalControl)
        End Function

        ''' <summary>
        ''' The index is parsed with Integer.Parse, which rejects "2.0" where CInt would accept it.
        ''' With three node items, "0" wraps the first item, while "3" raises
        ''' ArgumentOutOfRangeException from the ArrayList. That exception, a parse failure and a
        ''' non-IGUINodeItem entry are all caught and return Nothing.
        ''' </summary>
        Private Function CreateNodeItem(ByVal astrArgs() As String) As CRemoteStub
            Try
                Dim lIdx As Integer = Integer.Parse(astrArgs(0))
                Dim lNodeItem As IGUINodeItem = _
                 DirectCast(m_NavigationNode.GetNodeItems()(lIdx), IGUINodeItem)

                Return New CRemoteNodeItem(lNodeItem)
            Catch lException As Exception
                Return Nothing
            End Try
        End Function

        Protected Overrides ReadOnly Property CreatorTable() As CRemoteStub.TItem()
            Get
                Return m_CreatorTable
            End Get
        End Property

        ''' <summary>
        ''' Passes the interface to CRemoteObject.GetSourceInterface together with the
        ''' IGUINavigationNode type, then casts the result back. A result that does not implement
        ''' IGUINavigationNode would throw InvalidCastException.
        ''' </summary>
        Public Shared Function GetProxyInterface(ByVal aInterface As IGUINavigationNode) As IGUINavigationNode
            Return DirectCast(CRemoteObject.GetSourceInterface(aInterface, GetType(IGUINavigationNode)), IGUINavigationNode)
        End Function

        Public Overrides ReadOnly Property DispatchInterface() As Object
            Get
                Return m_NavigationNode
            End Get
        End Property

        ''' <summary>
        ''' Returns the raw child node. CreateNavigationNode is the path that wraps a child in its
        ''' own stub.
        ''' </summary>
        Public ReadOnly Property ChildNode(ByVal aChildNodeIndex As Integer) As IGUINavigationNode Implements IGUINavigationNode.ChildNode
            Get
                Return m_NavigationNode.ChildNode(aChildNodeIndex)
            End Get
        End Property

        Public ReadOnly Property ChildNodeCount() As Integer Implements IGUINavigationNode.ChildNodeCount
            Get
                Return m_NavigationNode.ChildNodeCount
            End Get
        End Property

        Public Function DoPostEdit(ByVal astrClient As String) As Boolean Implements IGUINavigationNode.DoPostEdit
            Return m_NavigationNode.DoPostEdit(astrClient)
        End Function

        Public Function DoPreEdit(ByVal astrClient As String) As Boolean Implements IGUINavigationNode.DoPreEdit
            Return m_NavigationNode.DoPreEdit(astrClient)
        End Function

        Public ReadOnly Property NodeItemsCount() As Integer Implements IGUINavigationNode.NodeItemsCount
            Get
                Return m_NavigationNode.NodeItemsCount
            End Get
        End Property

        Public Function GetNodeItems() As Collections.ArrayList Implements IGUINavigationNode.GetNodeItems
            Return m_NavigationNode.GetNodeItems
        End Function

        Public Function GetParameterPersistentValue(ByVal aParameterName As String) As String Implements IGUINavigationNode.GetParameterPersistentValue
            Return m_NavigationNode.GetParameterPersistentValue(aParameterName)
        End Function

        ''' <summary>
        ''' This property and the other parameterized checks below forward the user level, and where
        ''' present the child option, unchanged. All of the rules behind the answers live in the
        ''' wrapped node.
        ''' </summary>
        Public ReadOnly Property HasEditableParameters(ByVal aUserLevel As Integer, ByVal aNodeChildOption As NodeChildOption) As Boolean Implements IGUINavigationNode.HasEditableParameters
            Get
                Return m_NavigationNode.HasEditableParameters(aUserLevel, aNodeChildOption)
            End Get
        End Property

        Public ReadOnly Property IsDirectMode() As Boolean Implements IGUINavigationNode.IsDirectMode
            Get
                Return m_NavigationNode.IsDirectMode
            End Get
        End Property

        Public Function IsExpanded(ByVal aUserLevel As Integer) As Boolean Implements IGUINavigationNode.IsExpanded
            Return m_NavigationNode.IsExpanded(aUserLevel)
        End Function

        Public Function IsInvalidModified(ByVal aCheckChilds As Boolean, ByVal aUserLevel As Integer) As Boolean Implements IGUINavigationNode.IsInvalidModified
            Return m_NavigationNode.IsInvalidModified(aCheckChilds, aUserLevel)
        End Function

        Public ReadOnly Property IsLocked(ByVal aUserLevel As Integer) As Boolean Implements IGUINavigationNode.IsLocked
            Get
                Return m_NavigationNode.IsLocked(aUserLevel)
            End Get
        End Property

        Public ReadOnly Property IsReadable(ByVal aUserLevel As Integer, ByVal aNodeChildOption As NodeChildOption) As Boolean Implements IGUINavigationNode.IsReadable
            Get
                Return m_NavigationNode.IsReadable(aUserLevel, aNodeChildOption)
            End Get
        End Property

        Public Function IsValidModified(ByVal aCheckChilds As Boolean, ByVal aUserLevel As Integer) As Boolean Implements IGUINavigationNode.IsValidModified
            Return m_NavigationNode.IsValidModified(aCheckChilds, aUserLevel)
        End Function

        Public Function IsVisible(ByVal aUserLevel As Integer) As Boolean Implements IGUINavigationNode.IsVisible
            Return m_NavigationNode.IsVisible(aUserLevel)
        End Function

        Public ReadOnly Property IsWriteable(ByVal aUserLevel As Integer, ByVal aNodeChildOption As NodeChildOption) As Boolean Implements IGUINavigationNode.IsWriteable
            Get
                Return m_NavigationNode.IsWriteable(aUserLevel, aNodeChildOption)
            End Get
        End Property

        Public ReadOnly Property Key() As String Implements IGUINavigationNode.Key
            Get
                Return m_NavigationNode.Key
            End Get
        End Property

        ''' <summary>
        ''' The parameter name, user level and value go straight to the wrapped node. Any permission
        ''' check tied to the user level is made there, not in this stub.
        ''' </summary>
        Public Sub SetParameter(ByVal aParameterName As String, ByVal aUserLevel As Integer, ByVal aValue As String) Implements IGUINavigationNode.SetParameter
            m_NavigationNode.SetParameter(aParameterName, aUserLevel, aValue)
        End Sub

        Public ReadOnly Property State() As Model.DataBinding.ParameterState Implements IGUINavigationNode.State
            Get
                Return m_NavigationNode.State
            End Get
        End Property

        Public ReadOnly Property Text() As String Implements IGUINavigationNode.Text
            Get
                Return m_NavigationNode.Text
            End Get
        End Property

        Public ReadOnly Property UiLabel() As String Implements IGUINavigationNode.UiLabel
            Get
                Return m_NavigationNode.UiLabel
            End Get
        End Property

        Public ReadOnly Property ToolTipText() As String Implements IGUINavigationNode.ToolTipText
            Get
                Return m_NavigationNode.ToolTipText
            End Get
        End Property

        ''' <summary>
        ''' This overload takes a parameter name, while the parameterless ToolTipText above returns
        ''' the node's own tooltip. Both forward directly.
        ''' </summary>
        Public ReadOnly Property ToolTipText(ByVal aParameterName As String) As String Implements IGUINavigationNode.ToolTipText
            Get
                Return m_NavigationNode.ToolTipText(aParameterName)
            End Get
        End Property

        Public ReadOnly Property SeparatorToolTipText(ByVal aSeparatorName As String) As String Implements IGUINavigationNode.SeparatorToolTipText
            Get
                Return m_NavigationNode.SeparatorToolTipText(aSeparatorName)
            End Get
        End Property

        Public ReadOnly Property Environment() As IGUIAppEnvironment Implements IGUINavigationNode.Environment
            Get
                Return m_NavigationNode.Environment
            End Get
        End Property

        Public ReadOnly Property IsPrintable(ByVal aUserLevel As Integer, ByVal aNodeChildOption As NodeChildOption) As Boolean Implements IGUINavigationNode.IsPrintable
            Get
                Return m_NavigationNode.IsPrintable(aUserLevel, aNodeChildOption)
            End Get
        End Property

        ''' <summary>
        ''' VB binds optional defaults at the call site, so "View" applies only when the call is
        ''' made through a CRemoteNavigationNode reference. Calls made through IGUINavigationNode
        ''' use the interface's declared default. Either way, the name is then passed explicitly to
        ''' the wrapped node.
        ''' </summary>
        Public Function GetExternalControl(Optional ByVal aName As String = "View") As IGUIExternalControl Implements IGUINavigationNode.GetExternalControl
            Return m_NavigationNode.GetExternalControl(aName)
        End Function

        Public ReadOnly Property IsControl(Optional ByVal aName As String = "View") As Boolean Implements IGUINavigationNode.IsControl
            Get
                Return m_NavigationNode.IsControl(aName)
            End Get
        End Property

        ''' <summary>
        ''' The default here is "ViewOption", not the "View" used by GetExternalControl and
        ''' IsControl. Callers relying on defaults therefore query a different name for this
        ''' property.
        ''' </summary>
        Public ReadOnly Property ControlViewOption(Optional ByVal aName As String = "ViewOption") As String Implements IGUINavigationNode.ControlViewOption
            Get
                Return m_NavigationNode.ControlViewOption(aName)
            End Get
        End Property

    End Class

End Namespace
