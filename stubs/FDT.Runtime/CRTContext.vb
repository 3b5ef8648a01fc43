' Stand-in for the outside assembly MIDETRA.DTM.FDT.Runtime: the runtime context and the objects it hands out.
Namespace MIDETRA.DTM.FDT.Runtime

    ''' <summary>
    ''' The runtime context of one DTM instance. The project derives CDtmContext from it and
    ''' hands it to every business object.
    ''' </summary>
    Public Class CRTContext

        ''' <summary>
        ''' Sets up the objects that the context hands out (tracer, XML helpers, communicator,
        ''' data state, audit trail ...).
        ''' </summary>
        Public Sub New()
            m_Tracer = New MIDETRA.DTM.[Global].Tracing.CMethodTracer()
            m_XmlHelpers = New CRTXmlHelpers()
            m_Communicator = New CRTCommunicator()
            m_OnlineParameters = New CRTOnlineParameters(Me)
            m_DtmDataState = New CRTDtmDataState(Me)
            m_AuditTrail = New CRTAuditTrail()
            m_UserInformation = New CRTUserInformation()
            m_PersistMan = New CRTPersistMan(Me)
            m_DtmDeviceInfo = New CRTDtmDeviceInfo()
            m_DtmInformation = New CRTDtmInformation()
            CurrentLanguageId = 1033
        End Sub

        Private ReadOnly m_Tracer As MIDETRA.DTM.[Global].Tracing.CMethodTracer
        Private ReadOnly m_XmlHelpers As CRTXmlHelpers
        Private ReadOnly m_Communicator As CRTCommunicator
        Private ReadOnly m_OnlineParameters As CRTOnlineParameters
        Private ReadOnly m_DtmDataState As CRTDtmDataState
        Private ReadOnly m_AuditTrail As CRTAuditTrail
        Private ReadOnly m_UserInformation As CRTUserInformation
        Private ReadOnly m_PersistMan As CRTPersistMan
        Private ReadOnly m_DtmDeviceInfo As CRTDtmDeviceInfo
        Private ReadOnly m_DtmInformation As CRTDtmInformation
        Private m_SystemTag As String

#Region "Objects handed out"

        Public ReadOnly Property Tracer As MIDETRA.DTM.[Global].Tracing.CMethodTracer
            Get
                Return m_Tracer
            End Get
        End Property
        Public ReadOnly Property XmlHelpers As CRTXmlHelpers
            Get
                Return m_XmlHelpers
            End Get
        End Property
        Public ReadOnly Property Communicator As CRTCommunicator
            Get
                Return m_Communicator
            End Get
        End Property
        Public ReadOnly Property OnlineParameters As CRTOnlineParameters
            Get
                Return m_OnlineParameters
            End Get
        End Property
        Public ReadOnly Property DtmDataState As CRTDtmDataState
            Get
                Return m_DtmDataState
            End Get
        End Property
        Public ReadOnly Property AuditTrail As CRTAuditTrail
            Get
                Return m_AuditTrail
            End Get
        End Property
        Public ReadOnly Property UserInformation As CRTUserInformation
            Get
                Return m_UserInformation
            End Get
        End Property
        Public ReadOnly Property PersistMan As CRTPersistMan
            Get
                Return m_PersistMan
            End Get
        End Property
        Public ReadOnly Property DtmDeviceInfo As CRTDtmDeviceInfo
            Get
                Return m_DtmDeviceInfo
            End Get
        End Property
        Public ReadOnly Property DtmInformation As CRTDtmInformation
            Get
                Return m_DtmInformation
            End Get
        End Property

#End Region

#Region "Objects the project sets"

        ''' <summary>
        ''' The DTM business object; CDtmBusiness sets itself here in its constructor.
        ''' </summary>
        Public Property DtmInterface As CRTDtmInterface
        Public Property DataModel As IRTDataModel
        Public Property FunctionMan As CRTFunctionMan
        Public Property FDTContainer As CRTFdtContainerInterface
        Public Property Translator As IRTTranslator

#End Region

#Region "Settings and state"

        ''' <summary>
        ''' The system tag the frame gave in IDtm.Environment.
        ''' </summary>
        Public Property SystemTag As String
            Get
                Return m_SystemTag
            End Get
            Friend Set(ByVal value As String)
                m_SystemTag = value
            End Set
        End Property
        Public Property CurrentLanguageId As Integer
        Public Property AsyncSaveBehavior As Boolean
        Public Property AcceptCommRequestWhileGoingOffline As Boolean
        ''' <summary>
        ''' True lets CDtmServer.VerifyModel skip the licence check (CDeviceDtm's abSuppressModelVerify).
        ''' </summary>
        Public Property SuppressModelVerify As Boolean

        ''' <summary>
        ''' The frame allows the DTM's own dialogs (IDtm.PrivateDialogEnabled).
        ''' </summary>
        Public Property PrivateDialogEnabled As Boolean
            Get
                Return m_bPrivateDialogEnabled
            End Get
            Friend Set(ByVal value As Boolean)
                m_bPrivateDialogEnabled = value
            End Set
        End Property

        Private m_bPrivateDialogEnabled As Boolean

#End Region

#Region "Services"

        ''' <summary>
        ''' The label a GUI shows for this DTM instance: the device name with the frame's system tag.
        ''' </summary>
        Public Function GetAppropriateGuiLabel() As String
            Return String.Format("{0} ({1})", DtmDeviceInfo.DeviceName, SystemTag)
        End Function

        ''' <summary>
        ''' The runtime's own message texts (English).
        ''' </summary>
        Private Shared ReadOnly s_RuntimeMessages As New System.Collections.Generic.Dictionary(Of String, String) From {
            {"comm_err_at_param_upload", "Communication error while uploading the parameters."},
            {"comm_err_at_param_download", "Communication error while downloading the parameters."},
            {"comm_err_at_device_validation", "Communication error while validating the device."},
            {"comm_recover_hint", "Check the connection to the device and try again."},
            {"no_commands_for_param_upload", "There are no commands to upload the parameters."},
            {"no_commands_for_param_download", "There are no commands to download the parameters."},
            {"cannot_start_incon_param_download", "The download cannot start while parameters are invalid."},
            {"cannot_con_to_dev", "The connection to the device cannot be opened."},
            {"semantic_datatype_not_match", "The data type of parameter {0} does not match its semantic."}}

        ''' <summary>
        ''' The runtime's text of the key; the key itself when the runtime has none.
        ''' </summary>
        Public Function GetRuntimeDictionaryMessage(ByVal aKey As String) As String
            Dim lText As String = Nothing
            If s_RuntimeMessages.TryGetValue(aKey, lText) Then Return lText
            Return aKey
        End Function

        ''' <summary>
        ''' Passes the text to the frame's container; without a container (before Environment) it is dropped.
        ''' </summary>
        Public Sub LogErrorMessage(ByVal aMessageText As String)
            If FDTContainer IsNot Nothing Then FDTContainer.LogErrorMessage(aMessageText)
        End Sub

        Public Function DisplayMessage(ByVal aMsgText As String, _
                                       Optional ByVal aTitle As String = Nothing, _
                                       Optional ByVal aButtons As System.Windows.Forms.MessageBoxButtons = System.Windows.Forms.MessageBoxButtons.OK, _
                                       Optional ByVal aIcon As System.Windows.Forms.MessageBoxIcon = System.Windows.Forms.MessageBoxIcon.Exclamation, _
                                       Optional ByVal aDefButton As System.Windows.Forms.MessageBoxDefaultButton = System.Windows.Forms.MessageBoxDefaultButton.Button1, _
                                       Optional ByVal aHelpFile As String = Nothing, _
                                       Optional ByVal aHelpContext As String = Nothing) As System.Windows.Forms.DialogResult
            Return FDTContainer.FdtContainer.DisplayMessage(SystemTag, aMsgText, aButtons)
        End Function

        ''' <summary>
        ''' True when both strings name the same GUID.
        ''' </summary>
        Public Shared Function GuidStringsMatch(ByVal aGuid1 As String, ByVal aGuid2 As String) As Boolean
            If aGuid1 Is Nothing OrElse aGuid2 Is Nothing Then Return False
            Return String.Equals(aGuid1.Trim().Trim("{"c, "}"c), aGuid2.Trim().Trim("{"c, "}"c), StringComparison.OrdinalIgnoreCase)
        End Function

#End Region

    End Class

    ''' <summary>
    ''' XML helpers of the runtime: the XML paths and DOM helpers for FDT XML.
    ''' </summary>
    Public Class CRTXmlHelpers

        ''' <summary>
        ''' Raised when a value cannot be converted between a DTM node and the data model.
        ''' </summary>
        Public Class CRTXmlException
            Inherits Exception

            Public Sub New(ByVal aMessage As String, ByVal aInnerException As Exception)
                MyBase.New(aMessage, aInnerException)
            End Sub
        End Class

        Private m_AppPath As String
        Private m_AppDataPath As String
        Private m_XMLFormPath As String
        Private m_SharedXMLFormPath As String

        ''' <summary>
        ''' The paths are kept with a trailing directory separator (callers append file names), an empty path stays empty.
        ''' </summary>
        Public Property AppPath As String
            Get
                Return m_AppPath
            End Get
            Set(ByVal value As String)
                m_AppPath = WithTrailingSeparator(value)
            End Set
        End Property
        Public Property AppDataPath As String
            Get
                Return m_AppDataPath
            End Get
            Set(ByVal value As String)
                m_AppDataPath = WithTrailingSeparator(value)
            End Set
        End Property
        Public Property XMLFormPath As String
            Get
                Return m_XMLFormPath
            End Get
            Set(ByVal value As String)
                m_XMLFormPath = WithTrailingSeparator(value)
            End Set
        End Property
        Public Property SharedXMLFormPath As String
            Get
                Return m_SharedXMLFormPath
            End Get
            Set(ByVal value As String)
                m_SharedXMLFormPath = WithTrailingSeparator(value)
            End Set
        End Property

        Private Shared Function WithTrailingSeparator(ByVal aPath As String) As String
            If String.IsNullOrEmpty(aPath) Then Return aPath
            If aPath.EndsWith(System.IO.Path.DirectorySeparatorChar) OrElse aPath.EndsWith(System.IO.Path.AltDirectorySeparatorChar) Then Return aPath
            Return aPath & System.IO.Path.DirectorySeparatorChar
        End Function

        ''' <summary>
        ''' The namespace of the FDT data types, bound to the prefix "fdt".
        ''' </summary>
        Private Const FdtNamespaceURI As String = "x-schema:FDTDataTypesSchema.xml"

        ''' <summary>
        ''' The value as XML text (invariant numbers, "true"/"false", ISO dates); "" for Nothing.
        ''' </summary>
        Public Function ValueToString(ByVal aValue As Object) As String
            If aValue Is Nothing Then Return String.Empty
            Select Case System.Type.GetTypeCode(aValue.GetType())
                Case TypeCode.Boolean : Return System.Xml.XmlConvert.ToString(CBool(aValue))
                Case TypeCode.Single : Return System.Xml.XmlConvert.ToString(CSng(aValue))
                Case TypeCode.Double : Return System.Xml.XmlConvert.ToString(CDbl(aValue))
                Case TypeCode.DateTime : Return System.Xml.XmlConvert.ToString(CDate(aValue), System.Xml.XmlDateTimeSerializationMode.RoundtripKind)
            End Select
            Return System.Convert.ToString(aValue, System.Globalization.CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' Appends a child element; a name may carry its prefix ("fdt:NumberData"). Without a
        ''' namespace the element takes its parent's.
        ''' </summary>
        Public Function AddElement(ByVal aName As String, ByVal aParent As System.Xml.XmlNode, Optional ByVal aNamespaceURI As String = Nothing) As System.Xml.XmlElement
            If aNamespaceURI Is Nothing Then aNamespaceURI = aParent.NamespaceURI
            Dim lDocument As System.Xml.XmlDocument = If(aParent.OwnerDocument, CType(aParent, System.Xml.XmlDocument))
            Dim lstrPrefix As String = String.Empty
            Dim lnColon As Integer = aName.IndexOf(":"c)
            If lnColon >= 0 Then
                lstrPrefix = aName.Substring(0, lnColon)
                aName = aName.Substring(lnColon + 1)
            ElseIf aNamespaceURI <> String.Empty Then
                lstrPrefix = aParent.GetPrefixOfNamespace(aNamespaceURI)
            End If
            Return CType(aParent.AppendChild(lDocument.CreateElement(lstrPrefix, aName, aNamespaceURI)), System.Xml.XmlElement)
        End Function

        ''' <summary>
        ''' Sets the attribute to the value's text (ValueToString), replacing one of the same name
        ''' and namespace.
        ''' </summary>
        Public Function AddAttribute(ByVal aName As String, ByVal aValue As Object, ByVal aElement As System.Xml.XmlElement, Optional ByVal aNamespaceURI As String = Nothing) As System.Xml.XmlAttribute
            If aNamespaceURI Is Nothing Then aNamespaceURI = String.Empty
            Dim lAttribute As System.Xml.XmlAttribute = aElement.GetAttributeNode(aName, aNamespaceURI)
            If lAttribute Is Nothing Then
                Dim lstrPrefix As String = If(aNamespaceURI = String.Empty, String.Empty, aElement.GetPrefixOfNamespace(aNamespaceURI))
                lAttribute = aElement.Attributes.Append(aElement.OwnerDocument.CreateAttribute(lstrPrefix, aName, aNamespaceURI))
            End If
            lAttribute.Value = ValueToString(aValue)
            Return lAttribute
        End Function

        ''' <summary>
        ''' The attribute's text, "" when the node has none. An attribute asked for in a namespace
        ''' may also be written without one.
        ''' </summary>
        Public Function ReadAttribute(ByVal aName As String, ByVal aNode As System.Xml.XmlNode, Optional ByVal aNamespaceURI As String = Nothing) As String
            Dim lAttribute As System.Xml.XmlAttribute = Nothing
            If aNamespaceURI IsNot Nothing Then lAttribute = aNode.Attributes(aName, aNamespaceURI)
            If lAttribute Is Nothing Then lAttribute = aNode.Attributes(aName, String.Empty)
            If lAttribute Is Nothing Then Return String.Empty
            Return lAttribute.Value
        End Function

        ''' <summary>
        ''' Callers pass False as aMustExist when they only test whether the node exists. Without a
        ''' namespace manager the fdt prefix is bound (GetFdtNamespaceManager); a missing node that
        ''' must exist throws CRTXmlException.
        ''' </summary>
        Public Function SelectSingleNode(ByVal aNode As System.Xml.XmlNode, ByVal aXPath As String, Optional ByVal aNamespaceManager As System.Xml.XmlNamespaceManager = Nothing, Optional ByVal aMustExist As Boolean = True) As System.Xml.XmlNode
            If aNamespaceManager Is Nothing Then aNamespaceManager = GetFdtNamespaceManager(If(aNode.OwnerDocument, CType(aNode, System.Xml.XmlDocument)))
            Dim lNode As System.Xml.XmlNode = aNode.SelectSingleNode(aXPath, aNamespaceManager)
            If lNode Is Nothing AndAlso aMustExist Then Throw New CRTXmlException(String.Format("Node '{0}' not found below '{1}'.", aXPath, aNode.Name), Nothing)
            Return lNode
        End Function

        ''' <summary>
        ''' A namespace manager of the document with the prefix fdt bound to the FDT data types.
        ''' </summary>
        Public Function GetFdtNamespaceManager(ByVal aDocument As System.Xml.XmlDocument) As System.Xml.XmlNamespaceManager
            Dim lManager As New System.Xml.XmlNamespaceManager(aDocument.NameTable)
            lManager.AddNamespace("fdt", FdtNamespaceURI)
            Return lManager
        End Function

    End Class

    ''' <summary>
    ''' Named properties of the instance data set (the property stores of CDtmAppEnvironment).
    ''' </summary>
    Public Class CRTPersistMan

        Private ReadOnly m_RtContext As CRTContext
        Private ReadOnly m_Properties As New Hashtable()

        Friend Sub New(ByVal aRtContext As CRTContext)
            m_RtContext = aRtContext
        End Sub

        Public Function ReadProperty(ByVal aName As String, ByVal aDefaultValue As Object) As Object
            If m_Properties.ContainsKey(aName) Then Return m_Properties(aName)
            Return aDefaultValue
        End Function

        ''' <summary>
        ''' CDtmAppEnvironment passes "Not DtmDataState.HaveLocked" as the last argument; with
        ''' aSetModified the data set becomes Modified.
        ''' </summary>
        Public Sub WriteProperty(ByVal aName As String, ByVal aValue As Object, ByVal aDefaultValue As Object, ByVal aSetModified As Boolean)
            m_Properties(aName) = aValue
            If aSetModified Then m_RtContext.DtmDataState.DataPersistState = IRTPersist.RTDataPersistState.Modified
        End Sub

        Private Const PROPERTIES_KEY As String = "RTPersistMan"

        ''' <summary>
        ''' The properties go into the instance data set as copies, under one key.
        ''' </summary>
        Friend Sub WriteToPropBag(ByVal aPropBag As CRTPropertyBag)
            Dim lSaved As New Hashtable()
            For Each lEntry As DictionaryEntry In m_Properties
                lSaved(lEntry.Key) = Copy(lEntry.Value)
            Next
            aPropBag.WriteProperty(PROPERTIES_KEY, lSaved)
        End Sub

        ''' <summary>
        ''' The data set's properties come back; a table already handed out (a property store's)
        ''' takes the loaded entries in place of its own.
        ''' </summary>
        Friend Sub ReadFromPropBag(ByVal aPropBag As CRTPropertyBag)
            Dim lLoaded As Hashtable = CType(aPropBag.ReadProperty(PROPERTIES_KEY, New Hashtable()), Hashtable)
            For Each lEntry As DictionaryEntry In lLoaded
                Dim lTable As Hashtable = TryCast(m_Properties(lEntry.Key), Hashtable)
                If lTable Is Nothing OrElse Not TypeOf lEntry.Value Is Hashtable Then
                    m_Properties(lEntry.Key) = Copy(lEntry.Value)
                Else
                    lTable.Clear()
                    For Each lItem As DictionaryEntry In CType(lEntry.Value, Hashtable)
                        lTable(lItem.Key) = lItem.Value
                    Next
                End If
            Next
        End Sub

        Private Shared Function Copy(ByVal aValue As Object) As Object
            If TypeOf aValue Is ICloneable Then Return CType(aValue, ICloneable).Clone()
            Return aValue
        End Function

    End Class

    ''' <summary>
    ''' Information about the device that the DTM handles.
    ''' </summary>
    Public Class CRTDtmDeviceInfo

        Private m_DeviceName As String
        Private m_BusCategories As String()
        Private m_BusCategoryObjects As CRTDtmInit.RTBusCategory()

        Public Property DeviceName As String
            Get
                Return m_DeviceName
            End Get
            Friend Set(ByVal value As String)
                m_DeviceName = value
            End Set
        End Property

        ''' <summary>
        ''' The device version: "ManufacturerId/DeviceTypeId/DeviceVersion".
        ''' </summary>
        Public Property DeviceDescriptor As String
            Get
                Return m_DeviceDescriptor
            End Get
            Friend Set(ByVal value As String)
                m_DeviceDescriptor = value
            End Set
        End Property

        Private m_DeviceDescriptor As String

        ''' <summary>
        ''' The languages of the DTM's texts (its data model's GetDtmLanguages).
        ''' </summary>
        Public ReadOnly Property LanguageIds As Integer()
            Get
                Return m_LanguageIds
            End Get
        End Property

        Friend m_LanguageIds As Integer()

        ''' <summary>
        ''' The device's bus category GUIDs as strings.
        ''' </summary>
        Public Property BusCategories As String()
            Get
                Return m_BusCategories
            End Get
            Friend Set(ByVal value As String())
                m_BusCategories = value
            End Set
        End Property

        Public Property BusCategoryObjects As CRTDtmInit.RTBusCategory()
            Get
                Return m_BusCategoryObjects
            End Get
            Friend Set(ByVal value As CRTDtmInit.RTBusCategory())
                m_BusCategoryObjects = value
            End Set
        End Property

    End Class

    ''' <summary>
    ''' Reads the DTM information from the data model (IRTDataModel.DtmInformation).
    ''' </summary>
    Public Class CRTDtmInformation

        Private m_DtmInfo As RTDtmInfo
        Private m_DeviceVersions As RTDeviceVersionInfo()

        ''' <summary>
        ''' The device versions read by LoadInformationFromDataModel; Nothing before.
        ''' </summary>
        Friend ReadOnly Property DeviceVersions As RTDeviceVersionInfo()
            Get
                Return m_DeviceVersions
            End Get
        End Property

        ''' <summary>
        ''' Keeps the DTM info and the device versions of the context's data model and fills the
        ''' context's device info from the first device version.
        ''' </summary>
        Public Sub LoadInformationFromDataModel(ByVal aRtContext As CRTContext)
            Dim information As IRTDtmInformation = aRtContext.DataModel.DtmInformation
            m_DtmInfo = information.GetDtmInfo()
            m_DeviceVersions = information.GetDeviceVersions()

            Dim deviceInfo As CRTDtmDeviceInfo = aRtContext.DtmDeviceInfo
            deviceInfo.m_LanguageIds = information.GetDtmLanguages()
            If m_DeviceVersions Is Nothing OrElse m_DeviceVersions.Length = 0 Then
                deviceInfo.DeviceName = Nothing
                deviceInfo.BusCategories = Nothing
                deviceInfo.BusCategoryObjects = Nothing
                Return
            End If

            Dim firstVersion As RTDeviceVersionInfo = m_DeviceVersions(0)
            deviceInfo.DeviceName = firstVersion.Name
            deviceInfo.DeviceDescriptor = firstVersion.ManufacturerId & "/" & firstVersion.DeviceTypeId & "/" & firstVersion.DeviceVersion
            deviceInfo.BusCategories = firstVersion.BusCategories
            If firstVersion.BusCategories Is Nothing Then
                deviceInfo.BusCategoryObjects = Nothing
            Else
                Dim busCategoryObjects(firstVersion.BusCategories.Length - 1) As CRTDtmInit.RTBusCategory
                For index As Integer = 0 To firstVersion.BusCategories.Length - 1
                    busCategoryObjects(index) = New CRTDtmInit.RTBusCategory(firstVersion.BusCategories(index), CRTDtmInit.RTBusCategory.RTDTMCommunicationType.Protocol)
                Next
                deviceInfo.BusCategoryObjects = busCategoryObjects
            End If
        End Sub

    End Class

    ''' <summary>
    ''' The frame's user: level and roles.
    ''' </summary>
    Public Class CRTUserInformation

        Public Enum RTDtmUserLevel
            User
            Service
            Engineer
            Expert
        End Enum

        Public ReadOnly Property UserLevel As RTDtmUserLevel
        Public ReadOnly Property Administrator As Boolean
        Public ReadOnly Property OemService As Boolean

        ''' <summary>
        ''' Takes the user the frame names (IDtm.Config): the UserInformation element's userLevel
        ''' (a level's name), administrator and oemService ("true" or "false").
        ''' </summary>
        Friend Sub Load(ByVal aUserInformation As String)
            Dim lUser As System.Xml.XmlElement = CType(New System.Xml.XmlDocument() With {.InnerXml = aUserInformation}.DocumentElement, System.Xml.XmlElement)
            _UserLevel = CType([Enum].Parse(GetType(RTDtmUserLevel), lUser.GetAttribute("userLevel")), RTDtmUserLevel)
            _Administrator = lUser.GetAttribute("administrator") = "true"
            _OemService = lUser.GetAttribute("oemService") = "true"
        End Sub

    End Class

    ''' <summary>
    ''' The frame's audit trail.
    ''' </summary>
    Public Class CRTAuditTrail

        Public Enum RTAuditTrailEventType
            Write
        End Enum

        Public Enum RTAuditTrailEventTarget
            Variable
            InstanceDataSet
            RTParDevice
        End Enum

        Public MustInherit Class CRTAuditTrailEvent
        End Class

        ''' <summary>
        ''' A changed variable, with its old and new value as text.
        ''' </summary>
        Public Class CRTAuditTrailVariableEvent
            Inherits CRTAuditTrailEvent

            Private ReadOnly m_Name As String
            Private ReadOnly m_Target As RTAuditTrailEventTarget

            Public Sub New(ByVal aName As String, ByVal aTarget As RTAuditTrailEventTarget)
                m_Name = aName
                m_Target = aTarget
            End Sub

            Public ReadOnly Property Name As String
                Get
                    Return m_Name
                End Get
            End Property

            Public Property OldValue As String
            Public Property NewValue As String
        End Class

        Public Sub OnEvents(ByVal aEvent As CRTAuditTrailEvent)
            Events.Add(aEvent)
        End Sub

        ''' <summary>
        ''' The events the trail took, in order.
        ''' </summary>
        Public ReadOnly Property Events As New System.Collections.Generic.List(Of CRTAuditTrailEvent)()

        Public Sub OnEvents(ByVal aEvents() As CRTAuditTrailEvent)
            Events.AddRange(aEvents)
        End Sub

        ''' <summary>
        ''' Events of an open sequence are taken; those of another are dropped.
        ''' </summary>
        Public Sub OnEvents(ByVal aSequence As String, ByVal aEvents() As CRTAuditTrailEvent)
            If IsSequenceOpened(aSequence) Then Events.AddRange(aEvents)
        End Sub

        Private ReadOnly m_OpenSequences As New System.Collections.Generic.HashSet(Of String)()

        ''' <summary>
        ''' Returns the id of the sequence it opened.
        ''' </summary>
        Public Function StartSequence(ByVal aText As String, ByVal aType As RTAuditTrailEventType, ByVal aTarget As RTAuditTrailEventTarget) As String
            Dim lstrSequence As String = System.Guid.NewGuid().ToString()
            m_OpenSequences.Add(lstrSequence)
            SequenceTexts.Add(aText)
            Return lstrSequence
        End Function

        ''' <summary>
        ''' The texts of the sequences started, in order.
        ''' </summary>
        Public ReadOnly Property SequenceTexts As New System.Collections.Generic.List(Of String)()

        Public Function IsSequenceOpened(ByVal aSequence As String) As Boolean
            Return m_OpenSequences.Contains(aSequence)
        End Function

        Public Sub EndSequence(ByVal aSequence As String)
            m_OpenSequences.Remove(aSequence)
        End Sub

    End Class

    ''' <summary>
    ''' Helpers for parameter paths.
    ''' </summary>
    Public Class CRTParameterPath

        Public Const Separator As Char = "/"c

        ''' <summary>
        ''' The two paths joined by one separator.
        ''' </summary>
        Public Shared Function CombinePaths(ByVal aPath1 As String, ByVal aPath2 As String) As String
            If String.IsNullOrEmpty(aPath1) Then Return aPath2
            If String.IsNullOrEmpty(aPath2) Then Return aPath1
            Return aPath1.TrimEnd(Separator) & Separator & aPath2.TrimStart(Separator)
        End Function

        Public Shared Sub SupplyLeadingSeparator(ByRef aPath As String)
            If Not aPath.StartsWith(Separator) Then aPath = Separator & aPath
        End Sub

        Public Shared Sub SupplyTrailingSeparator(ByRef aPath As String)
            If Not aPath.EndsWith(Separator) Then aPath &= Separator
        End Sub

    End Class

End Namespace
