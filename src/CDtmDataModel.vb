Imports MIDETRA.DTM.FDT.Runtime
Imports MIDETRA.DTM.GUI.Interface
Imports MIDETRA.DTM.[Global]
Imports ICS.Libraries.ProcessModel


''' <summary>
''' The CDtmDataModel class is the main persistence object of the data
''' model of a device DTM. It is owned by the IRTContext object
''' and manages the IRTParameter objects and also (depending on the 
''' data model implementation) other complex data containers like 
''' method state machines and a device information object. These containers
''' are owned by the data model and passed out to the frontend via 
''' associated interfaces. They also need to be streamed as part of the DTM
''' project, therefore also the CDtmDataModel class itself is a persistence object.
''' </summary>
<Runtime.InteropServices.ComVisible(False)> _
Public Class CDtmDataModel
    Implements IRTPersist, IRTDataModel

#Region "Definition of instance data members"

    Private m_RtContext As CRTContext
    Private m_DataSetState As CRTDtmDataState.RTDtmDataSetState

    'stores all the channels of the DTM
    Private m_Channels As Hashtable

    'stores the Data Server
    Private m_DataServer As CDtmServer

    'stores the protocol factory
    Private m_ProtocolFactory As CDtmProtocolFactory

    'stores the DtmInfoProvider
    Private m_DtmInfoProvider As CDtmInfoProvider

    'stores the DtmFunctionProvider
    Private m_DtmFunctionProvider As CDtmFunctionProvider

#End Region

#Region "Overridden IRTPersist methods"

    Public Overridable Sub InitNew(ByVal aDtmInit As CRTDtmInit) Implements IRTPersist.InitNew
        ' No init necessary, just fresh state to start with
    End Sub

    ''' <summary>
    ''' Without a main data server nothing is loaded. The channel list is read before the data
    ''' server, in the same order WriteToPropBag uses, so the two methods must change together.
    ''' </summary>
    Public Overridable Sub ReadFromPropBag(ByVal aPropBag As CRTPropertyBag) Implements IRTPersist.ReadFromPropBag

        Dim dataServer As CDtmServer = GetDataServer(CProcessTransServer.MainServerId)

        If dataServer Is Nothing Then Return

        Dim channelList As CDtmChannelList = CType(GetChannelList(), CDtmChannelList)

        'XxxDDesc
        channelList.ReadFromPropBag(aPropBag)

        'Untagged data model (XxD parameters)
        dataServer.ReadFromPropBag(aPropBag)

    End Sub

    ''' <summary>
    ''' Same order as ReadFromPropBag: channel list first, then the data server parameters.
    ''' </summary>
    Public Overridable Sub WriteToPropBag(ByVal aPropBag As CRTPropertyBag) Implements IRTPersist.WriteToPropBag

        Dim dataServer As CDtmServer = GetDataServer(CProcessTransServer.MainServerId)

        If dataServer Is Nothing Then Return

        Dim channelList As CDtmChannelList = CType(GetChannelList(), CDtmChannelList)

        'XxxDDesc
        channelList.WriteToPropBag(aPropBag)

        'Untagged data model (XxD parameters)
        dataServer.WriteToPropBag(aPropBag)

    End Sub

#End Region

#Region "Overridden IRTDataModel methods"

    Public ReadOnly Property DtmInformation() As IRTDtmInformation Implements IRTDataModel.DtmInformation
        Get
            ' Created lazily with the data server current at first access. It is not rebuilt
            ' if Create later assigns another server.
            If m_DtmInfoProvider Is Nothing Then
                m_DtmInfoProvider = New CDtmInfoProvider(m_DataServer)
            End If

            Return m_DtmInfoProvider
        End Get
    End Property

    Public Property ActiveBusCategory() As String Implements IRTDataModel.ActiveBusCategory
        Get
            Return ProtocolFactory.ActiveBusCategory
        End Get
        Set(ByVal Value As String)
            ' Setting the current value again is a no-op, even while communicating. The
            ' communication check and the validation apply only to a real change.
            If Value <> ProtocolFactory.ActiveBusCategory Then
                ' Only allow active bus category switch while not communicating
                If RTContext.Communicator.CommProtocolObject IsNot Nothing Then
                    Throw New InvalidOperationException("Cannot change active bus category while communication is set.")
                End If

                ' A new value is accepted only if it matches one of the device's declared bus
                ' categories. With no list, every change is rejected.
                Dim busCategories As String() = RTContext.DtmDeviceInfo.BusCategories
                If Not busCategories Is Nothing Then

                    For Each busCategory As String In busCategories
                        If CRTContext.GuidStringsMatch(busCategory, Value) Then
                            ProtocolFactory.ActiveBusCategory = Value
                            Return
                        End If
                    Next

                End If

                Throw New InvalidOperationException( _
                          String.Format("Unsupported bus category '{0}' rejected.", Value))
            End If
        End Set
    End Property

    Public Sub CreateDataModel(ByVal aDtmInit As CRTDtmInit) Implements IRTDataModel.CreateDataModel

        Trace.WriteLine(String.Format( _
           "CreateDataModel called for device/subdevice {0}/{1} and version {2}.", _
           aDtmInit.DeviceTypeId, aDtmInit.SubDeviceType, aDtmInit.DeviceVersion))

        ' Re-create data model if needed
        Dim newDataModel As CDtmDataModel = ReCreateFromInstanceData(aDtmInit)

        ' On re-creation we need to inform the framework, that RTContext needs to update its data model,
        ' otherwise new data model is ineffective for other components
        If Not (newDataModel Is Me) Then
            ' The event is raised only when ReCreateFromInstanceData hands back another
            ' instance. The base class returns Me, so the event is never raised here. Init
            ' then runs on whichever model is in use.
            RaiseEvent DataModelRecreated(newDataModel)
        End If

        ' Use re-created or remain on this data model
        ' re-creation means: channel list and dtm data are created after
        ' with create channel we set param names in the channels
        ' with create data we set for each parameter the device specific correct data
        '      xxxDtmItem class is created by the param name
        '      and because of that datamodul version "9" is also
        '      copied to the new datamodul version "10", even if the version
        '      cannot be used for this
        newDataModel.Init(aDtmInit)

    End Sub

    Public Overridable Property DeviceData(ByVal aKey As IRTDataModel.RTDeviceDataKey) As Object Implements IRTDataModel.DeviceData
        Get
            Dim strDeviceDataName As String = DeviceDataKeyToParamName(aKey)
            ' An empty name means this model has no parameter for the key, and Nothing is
            ' returned instead of an error. Derived classes extend the mapping by overriding
            ' DeviceDataKeyToParamName.
            If strDeviceDataName.Length = 0 Then
                Return Nothing
            End If

            Dim dataServer As CDtmServer = GetDataServer(CProcessTransServer.MainServerId)
            If dataServer Is Nothing Then Return Nothing

            Dim aPar As IRTParameter = dataServer.GetParameter(strDeviceDataName)

            'Be sure to give correct parameter names
            If aPar Is Nothing Then Return Nothing

            Return aPar.Value
        End Get
        Set(ByVal Value As Object)
            Dim strDeviceDataName As String = DeviceDataKeyToParamName(aKey)

            ' Keys without a parameter name are ignored on write.
            If strDeviceDataName.Length = 0 Then
                Return
            End If

            Dim dataServer As CDtmServer = GetDataServer(CProcessTransServer.MainServerId)
            If dataServer Is Nothing Then Return

            Dim aPar As IRTParameter = dataServer.GetParameter(strDeviceDataName)

            'Be sure to give correct parameter names
            If aPar Is Nothing Then Return

            'Parameter handling are to be done in derived class
            If (aKey = IRTDataModel.RTDeviceDataKey.Bmcp) Then

                ' BMCP writes go through UpdateBMCPFromFrame instead of a direct assignment,
                ' so derived classes can check or spread the value. A False result becomes an
                ' ApplicationException.
                If Not UpdateBMCPFromFrame(aPar, Value.ToString) Then
                    Throw New ApplicationException( _
                       String.Format("BMCP '{0}' is rejected.", Value.ToString))
                End If

            Else
                aPar.Value = Value
            End If
        End Set
    End Property

    Public Function TriggerUpDownload(ByVal aInvokeId As String, ByVal aParameterPath As String, _
            ByVal abDownload As Boolean) As Boolean Implements IRTDataModel.TriggerUpDownload

        Dim dataServer As CDtmServer = GetDataServer(CProcessTransServer.MainServerId)

        If dataServer Is Nothing Then Return False

        Return dataServer.TriggerUpDownload(aInvokeId, aParameterPath, abDownload)

    End Function

    Public Function CancelUpDownload(ByVal aInvokeId As String) As Boolean Implements IRTDataModel.CancelUpDownload

        Dim dataServer As CDtmServer = GetDataServer(CProcessTransServer.MainServerId)

        If dataServer Is Nothing Then Return False

        Return dataServer.CancelUpDownload(aInvokeId)

    End Function

    Public Function TriggerReadWrite(ByVal aInvokeId As String, ByVal aParameterList As IRTParameterList, _
            ByVal abWrite As Boolean, ByVal aAuditTrailText As String, ByVal aCallback As IRTProgress) As Boolean _
            Implements IRTDataModel.TriggerReadWrite

        ' Only lists made by this model are accepted. Any other IRTParameterList returns False
        ' without starting anything. The list's own server is used, so a list built for a
        ' dataset runs against that dataset, not the main server.
        If Not TypeOf aParameterList Is CDtmParameterList Then Return False

        Dim dtmParameterList As CDtmParameterList = CType(aParameterList, CDtmParameterList)

        Return dtmParameterList.DtmServer.TriggerReadWrite(aInvokeId, _
               dtmParameterList.ParameterNames, abWrite, aAuditTrailText, aCallback)

    End Function

    Public Function CancelReadWrite(ByVal aInvokeId As String, ByVal aParameterList As IRTParameterList) As Boolean _
            Implements IRTDataModel.CancelReadWrite

        ' Cancellation goes to the server the list was built on, so pass the same list used to
        ' trigger the operation.
        If Not TypeOf aParameterList Is CDtmParameterList Then Return False

        Return CType(aParameterList, CDtmParameterList).DtmServer.CancelReadWrite(aInvokeId)

    End Function

    Public Function ReadDeviceStatus(ByVal aInvokeId As String, ByVal aParameterList As IRTParameterList, _
            ByVal aCallback As IRTProgress) As Boolean Implements IRTDataModel.ReadDeviceStatus

        ' Like TriggerReadWrite, foreign list types return False.
        If Not TypeOf aParameterList Is CDtmParameterList Then Return False

        Return CType(aParameterList, CDtmParameterList).DtmServer.ReadDeviceStatus(aInvokeId, aCallback)

    End Function

    Public Function GetParameterList(ByVal aParameterPath As String, _
            Optional ByVal aFunctionCall As CRTFunctionCall = Nothing) As IRTParameterList _
            Implements IRTDataModel.GetParameterList

        Dim dataServer As CDtmServer = GetDataServer(CProcessTransServer.MainServerId)

        ' Parameter-path lists always use the main server. The overload with a dataset id uses
        ' that dataset's sub server.
        Return New CDtmParameterList(aParameterPath, dataServer)

    End Function

    Public Function GetParameterList(ByVal aParameterPath As String, _
            ByVal aDatasetId As System.Guid) As IRTParameterList _
            Implements IRTDataModel.GetParameterList

        Return New CDtmParameterList(aParameterPath, GetDataServer(aDatasetId))

    End Function

    Public Function GetParameterList(ByVal aParameterNames() As String) As IRTParameterList _
            Implements IRTDataModel.GetParameterList

        Dim dataServer As CDtmServer = GetDataServer(CProcessTransServer.MainServerId)

        Return New CDtmParameterList(aParameterNames, dataServer)

    End Function

    Public Function GetParameterList(ByVal aParameterNames() As String, _
            ByVal aDatasetId As System.Guid) As IRTParameterList _
            Implements IRTDataModel.GetParameterList

        Return New CDtmParameterList(aParameterNames, GetDataServer(aDatasetId))

    End Function

    Public Function CreateDataset(Optional ByVal aParameterPath As String = "") As System.Guid Implements IRTDataModel.CreateDataset

        Dim dataServer As CDtmServer = GetDataServer(CProcessTransServer.MainServerId)

        ' The returned Guid identifies the new sub server. It is the id to pass to
        ' GetDataServer or to the dataset overloads of GetParameterList.
        Return dataServer.StartSubServer(New CSelectConditionSet)

    End Function

    Public Function GetChannelList() As IRTChannelList Implements IRTDataModel.ChannelList

        ' A new wrapper is made on each call, but all wrappers share the one Channels table.
        Return New CDtmChannelList(Channels)

    End Function

    Public Function GetDtmFunctions() As CRTDtmFunctionInfo Implements IRTDataModel.GetDtmFunctions
        ' Same lazy creation as DtmInformation, bound to the data server present at first
        ' call.
        If m_DtmFunctionProvider Is Nothing Then
            m_DtmFunctionProvider = New CDtmFunctionProvider(m_DataServer)
        End If

        Return m_DtmFunctionProvider.GetDtmFunctions()
    End Function

    Public Overridable Property DataSetState() As CRTDtmDataState.RTDtmDataSetState Implements IRTDataModel.DataSetState
        Get
            Return m_DataSetState
        End Get
        Set(ByVal Value As CRTDtmDataState.RTDtmDataSetState)
            If Value <> m_DataSetState Then
                m_DataSetState = Value
            End If
        End Set
    End Property

#End Region


#Region "Definition of public events"

    Public Event DataModelRecreated(ByVal aNewModel As CDtmDataModel)

#End Region

#Region "Definition of public constructor methods"

    Public Sub New(ByVal aRtContext As CRTContext)
        m_RtContext = aRtContext
        ' New models start in the Online dataset state.
        m_DataSetState = CRTDtmDataState.RTDtmDataSetState.Online
        m_ProtocolFactory = New CDtmDefaultProtocolFactory

        m_DtmInfoProvider = Nothing
        m_DtmFunctionProvider = Nothing
    End Sub

    Public Sub New(ByVal aRtContext As CRTContext, ByVal aProtocolFactory As CDtmProtocolFactory)
        m_RtContext = aRtContext
        m_DataSetState = CRTDtmDataState.RTDtmDataSetState.Online
        m_ProtocolFactory = aProtocolFactory
        m_DtmInfoProvider = Nothing
        m_DtmFunctionProvider = Nothing
    End Sub

    ''' <summary>
    ''' Reference fields are assigned, not cloned. The new model shares the channel table, data
    ''' server, protocol factory and providers with the source model.
    ''' </summary>
    Public Sub New(ByVal aDataModel As CDtmDataModel)

        m_RtContext = aDataModel.m_RtContext
        m_DataSetState = aDataModel.m_DataSetState

        m_Channels = aDataModel.m_Channels
        m_DataServer = aDataModel.m_DataServer
        m_ProtocolFactory = aDataModel.m_ProtocolFactory

        m_DtmInfoProvider = aDataModel.m_DtmInfoProvider
        m_DtmFunctionProvider = aDataModel.m_DtmFunctionProvider

    End Sub

#End Region

#Region "Definition of protected methods"
    ''' <summary>
    ''' m_DataServer is assigned only by Create or the copy constructor, so one of them must run
    ''' before Init.
    ''' </summary>
    Protected Sub Init(ByVal aDtmInit As CRTDtmInit)
        Try
            ' The first declared bus category becomes active, or the empty Guid string when
            ' none is declared. Failures here are only traced, so the server startup below
            ' still runs.
            If (Not aDtmInit.BusCategories Is Nothing AndAlso aDtmInit.BusCategories.Length > 0) Then
                ProtocolFactory.ActiveBusCategory = aDtmInit.BusCategories(0).ToString
            Else
                ProtocolFactory.ActiveBusCategory = Guid.Empty.ToString()
            End If
        Catch ex As Exception
            m_RtContext.Tracer.ReportException(ex, System.Reflection.MethodBase.GetCurrentMethod())
        End Try

        ' This is done anyway, because in DtmManager.CreateInstance only
        ' the service ports are initialized with UDT data types
        ' then m_DataServer.Startup(aDtmInit) is called. Here in the 
        ' xxSProtocolProvider the BMCP data is initialized and many
        ' other things happens. Not sure but seems necessary.

        If (m_DataServer.Startup(aDtmInit)) Then

            'initialize all sub servers with default language
            m_DataServer.SetLanguage(m_RtContext.CurrentLanguageId)

            ' Channels are built only when the data server asks for a channel module.
            ' Otherwise the channel table stays empty.
            If m_DataServer.CreateChannelModule Then
                CreateChannels()
                m_RtContext.Tracer.ReportMessage(String.Format("{0} channels created.", Channels.Count), Tracing.ITracer.RTSeverity.Info)
            Else
                m_RtContext.Tracer.ReportMessage("No channels have been created.", Tracing.ITracer.RTSeverity.Info)
            End If

        Else
            ' A failed startup is fatal, unlike the bus category step above.
            Throw New ApplicationException("Could not create data model! XML data base may be missing or invalid.")
        End If

    End Sub

    Protected Overridable Function DeviceDataKeyToParamName(ByVal aKey As IRTDataModel.RTDeviceDataKey) As String

        Select Case aKey

            Case IRTDataModel.RTDeviceDataKey.DeviceAddress
                Return "_MAIN.DEVICE_ADDRESS"

            Case IRTDataModel.RTDeviceDataKey.DeviceTag
                Return "_MAIN.DEVICE_TAG"

            Case IRTDataModel.RTDeviceDataKey.API
                Return "_MAIN.API"

            Case IRTDataModel.RTDeviceDataKey.Bmcp
                Dim sDataName As String = "_MAIN.BMCP"

                If Not (m_RtContext.DtmDeviceInfo Is Nothing) Then
                    Dim busCategories As String() = m_RtContext.DtmDeviceInfo.BusCategories

                    If Not busCategories Is Nothing Then
                        sDataName = String.Empty

                        For Each busCategory As String In busCategories
                            ' BMCP maps to a parameter only when the device lists this bus
                            ' category. If the device info or its category list is absent, the
                            ' default name is kept. If a list exists but none of its entries
                            ' match, an empty name is returned, so DeviceData reads Nothing
                            ' and ignores writes.
                            If CRTContext.GuidStringsMatch(busCategory, "036D1499-387B-11D4-86E1-00E0987270B9") Then
                                Return "_MAIN.BMCP"
                            End If
                        Next

                    End If
                End If

                Return sDataName

            Case IRTDataModel.RTDeviceDataKey.DeviceStatus
                Return "_MAIN.FDT_DEVICE_STATUS"

            Case Else
                Return String.Empty
        End Select
    End Function

    Protected Overridable Function ReCreateFromInstanceData(ByVal aDtmInit As CRTDtmInit) As CDtmDataModel
        Return Me
    End Function

    'function for loading the data model with DD data into the DTM+DD data model
    Public Overridable Function Create(ByVal aServer As CDtmServer) As Boolean
        ' Create replaces the channel table with an empty one. Channels are filled later by
        ' CreateChannels during Init.
        m_Channels = New Hashtable

        m_DataServer = aServer

        'initialize all sub servers with default language
        m_DataServer.SetLanguage(m_RtContext.CurrentLanguageId)

        'Initialize translator
        m_RtContext.Translator = New CDtmTranslator(m_DataServer)

        'Reading DTM Info
        Try
            ' A failure to load DTM information is traced and reported as False, not rethrown.
            m_RtContext.DtmInformation.LoadInformationFromDataModel(m_RtContext)
        Catch ex As Exception
            m_RtContext.Tracer.ReportException(ex, System.Reflection.MethodBase.GetCurrentMethod())
            Return False
        End Try

        Return True
    End Function

    Public Sub Clear()
        ' The server is shut down but the reference is kept, so GetDataServer can still return
        ' it afterwards.
        If m_DataServer IsNot Nothing Then
            m_DataServer.Shutdown()
        End If
    End Sub

    Public Sub SetLanguage(ByVal anLCID As Integer)
        Dim dataServer As CDtmServer = GetDataServer(CProcessTransServer.MainServerId)

        If dataServer IsNot Nothing Then
            dataServer.SetLanguage(anLCID)
        End If
    End Sub

    Public Function GetDictonaryText(ByVal astrKey As String) As String
        Dim dataServer As CDtmServer = GetDataServer(CProcessTransServer.MainServerId)

        Return dataServer.DtmMirror.GetDictonaryText(astrKey)
    End Function

#End Region

#Region "Definition of public instance members"

    Public ReadOnly Property RTContext() As CRTContext
        Get
            Return m_RtContext
        End Get
    End Property

    Public ReadOnly Property Parameters() As ArrayList
        Get
            Dim dataServer As CDtmServer = GetDataServer(CProcessTransServer.MainServerId)

            Return dataServer.GetParameters()

        End Get
    End Property

    Public ReadOnly Property Channels() As Hashtable
        Get
            Return m_Channels
        End Get
    End Property

    'returns a sub server for a certain data set id  
    Public Function GetDataServer(ByVal aServerId As Guid) As CDtmServer
        ' Returns Nothing until Create has assigned a server. Callers such as ReadFromPropBag
        ' and TriggerUpDownload rely on that to return early.
        If (m_DataServer Is Nothing) Then Return Nothing

        Return CType(m_DataServer.GetSubServer(aServerId), CDtmServer)
    End Function

    Public Property ProtocolFactory() As CDtmProtocolFactory
        Get
            Return m_ProtocolFactory
        End Get
        Set(ByVal Value As CDtmProtocolFactory)
            m_ProtocolFactory = Value
        End Set
    End Property

#End Region

#Region "Definition of protected methods for creating channels, setting up BMCP etc related to this instance"

    Protected Overridable Sub CreateChannels()

        'need to be implemented by the device specific part

    End Sub

    Protected Overridable Sub UpdateBMCPFromParameters()
        'need to be implemented by the derived classes

        'Note: do not call UpdateChannels() inside, 
        'it must be called on parameter changed

    End Sub

    'BMCP is to be updated from parameter frame
    'do nothing for imms because of already xpart exist in dd(pdd):
    'invoking of update xpart from framepart is done 
    'in mapping handler class:
    '     avoiding of loop handling with topology update
    'base handling for other special dtm update dd
    'midetra topology has own special dd handling
    Protected Overridable Function UpdateBMCPFromFrame(ByVal aBmcpPar As IRTParameter, ByVal aNewValue As String) As Boolean
        ' The base class accepts any value and always returns True, so a BMCP write through
        ' DeviceData never throws here.
        aBmcpPar.Value = aNewValue

        Return True
    End Function

    Protected Overridable Sub UpdateParametersfromBMCP()
        'empty for default
    End Sub

    Protected Overridable Sub ConfigureChannelsFromBMCP()
        'empty for default (nothing to do)

        'Note: UpdateChannels() standard procedure call is 
        'to be executed in this method
    End Sub

#End Region

#Region "Definition of mehtods to implement send protection on PC side (AHP_253)"
    Public Overridable Function IsCommunicationParameterModified() As Boolean
        ' The base model never reports modified communication parameters. Derived classes
        ' override this together with UpdateCommuncicationParameterLocks.
        Return False
    End Function

    Public Overridable Sub UpdateCommuncicationParameterLocks()
        ' insert in here receive protection of the parameter
    End Sub
#End Region

End Class
