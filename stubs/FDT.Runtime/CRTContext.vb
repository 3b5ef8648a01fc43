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
            Throw New NotImplementedException()
        End Sub

#Region "Objects handed out"

        Public ReadOnly Property Tracer As MIDETRA.DTM.[Global].Tracing.CMethodTracer
        Public ReadOnly Property XmlHelpers As CRTXmlHelpers
        Public ReadOnly Property Communicator As CRTCommunicator
        Public ReadOnly Property OnlineParameters As CRTOnlineParameters
        Public ReadOnly Property DtmDataState As CRTDtmDataState
        Public ReadOnly Property AuditTrail As CRTAuditTrail
        Public ReadOnly Property UserInformation As CRTUserInformation
        Public ReadOnly Property PersistMan As CRTPersistMan
        Public ReadOnly Property DtmDeviceInfo As CRTDtmDeviceInfo
        Public ReadOnly Property DtmInformation As CRTDtmInformation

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
        Public ReadOnly Property SystemTag As String
        Public Property CurrentLanguageId As Integer
        Public Property AsyncSaveBehavior As Boolean
        Public Property AcceptCommRequestWhileGoingOffline As Boolean
        ''' <summary>
        ''' True lets CDtmServer.VerifyModel skip the licence check (CDeviceDtm's abSuppressModelVerify).
        ''' </summary>
        Public Property SuppressModelVerify As Boolean

        Public ReadOnly Property PrivateDialogEnabled As Boolean
            Get
                Throw New NotImplementedException()
            End Get
        End Property

#End Region

#Region "Services"

        Public Function GetAppropriateGuiLabel() As String
            Throw New NotImplementedException()
        End Function

        Public Function GetRuntimeDictionaryMessage(ByVal aKey As String) As String
            Throw New NotImplementedException()
        End Function

        Public Sub LogErrorMessage(ByVal aMessageText As String)
            Throw New NotImplementedException()
        End Sub

        Public Function DisplayMessage(ByVal aMsgText As String, _
                                       Optional ByVal aTitle As String = Nothing, _
                                       Optional ByVal aButtons As System.Windows.Forms.MessageBoxButtons = System.Windows.Forms.MessageBoxButtons.OK, _
                                       Optional ByVal aIcon As System.Windows.Forms.MessageBoxIcon = System.Windows.Forms.MessageBoxIcon.Exclamation, _
                                       Optional ByVal aDefButton As System.Windows.Forms.MessageBoxDefaultButton = System.Windows.Forms.MessageBoxDefaultButton.Button1, _
                                       Optional ByVal aHelpFile As String = Nothing, _
                                       Optional ByVal aHelpContext As String = Nothing) As System.Windows.Forms.DialogResult
            Throw New NotImplementedException()
        End Function

        ''' <summary>
        ''' True when both strings name the same GUID.
        ''' </summary>
        Public Shared Function GuidStringsMatch(ByVal aGuid1 As String, ByVal aGuid2 As String) As Boolean
            Throw New NotImplementedException()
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

        Public Property AppPath As String
        Public Property AppDataPath As String
        Public Property XMLFormPath As String
        Public Property SharedXMLFormPath As String

        Public Function ValueToString(ByVal aValue As Object) As String
            Throw New NotImplementedException()
        End Function

        Public Function AddElement(ByVal aName As String, ByVal aParent As System.Xml.XmlNode, Optional ByVal aNamespaceURI As String = Nothing) As System.Xml.XmlElement
            Throw New NotImplementedException()
        End Function

        Public Function AddAttribute(ByVal aName As String, ByVal aValue As Object, ByVal aElement As System.Xml.XmlElement, Optional ByVal aNamespaceURI As String = Nothing) As System.Xml.XmlAttribute
            Throw New NotImplementedException()
        End Function

        Public Function ReadAttribute(ByVal aName As String, ByVal aNode As System.Xml.XmlNode, Optional ByVal aNamespaceURI As String = Nothing) As String
            Throw New NotImplementedException()
        End Function

        ''' <summary>
        ''' Callers pass False as aMustExist when they only test whether the node exists.
        ''' </summary>
        Public Function SelectSingleNode(ByVal aNode As System.Xml.XmlNode, ByVal aXPath As String, Optional ByVal aNamespaceManager As System.Xml.XmlNamespaceManager = Nothing, Optional ByVal aMustExist As Boolean = True) As System.Xml.XmlNode
            Throw New NotImplementedException()
        End Function

        Public Function GetFdtNamespaceManager(ByVal aDocument As System.Xml.XmlDocument) As System.Xml.XmlNamespaceManager
            Throw New NotImplementedException()
        End Function

    End Class

    ''' <summary>
    ''' Named properties of the instance data set (the property stores of CDtmAppEnvironment).
    ''' </summary>
    Public Class CRTPersistMan

        Public Function ReadProperty(ByVal aName As String, ByVal aDefaultValue As Object) As Object
            Throw New NotImplementedException()
        End Function

        ''' <summary>
        ''' CDtmAppEnvironment passes "Not DtmDataState.HaveLocked" as the last argument.
        ''' </summary>
        Public Sub WriteProperty(ByVal aName As String, ByVal aValue As Object, ByVal aDefaultValue As Object, ByVal aSetModified As Boolean)
            Throw New NotImplementedException()
        End Sub

    End Class

    ''' <summary>
    ''' Information about the device that the DTM handles.
    ''' </summary>
    Public Class CRTDtmDeviceInfo

        Public ReadOnly Property DeviceName As String
        Public ReadOnly Property DeviceDescriptor As String
        Public ReadOnly Property LanguageIds As Integer()
        ''' <summary>
        ''' The device's bus category GUIDs as strings.
        ''' </summary>
        Public ReadOnly Property BusCategories As String()
        Public ReadOnly Property BusCategoryObjects As CRTDtmInit.RTBusCategory()

    End Class

    ''' <summary>
    ''' Reads the DTM information from the data model (IRTDataModel.DtmInformation).
    ''' </summary>
    Public Class CRTDtmInformation

        Public Sub LoadInformationFromDataModel(ByVal aRtContext As CRTContext)
            Throw New NotImplementedException()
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

            Public Property OldValue As String
            Public Property NewValue As String
        End Class

        Public Sub OnEvents(ByVal aEvent As CRTAuditTrailEvent)
            Throw New NotImplementedException()
        End Sub

        Public Sub OnEvents(ByVal aEvents() As CRTAuditTrailEvent)
            Throw New NotImplementedException()
        End Sub

        Public Sub OnEvents(ByVal aSequence As String, ByVal aEvents() As CRTAuditTrailEvent)
            Throw New NotImplementedException()
        End Sub

        ''' <summary>
        ''' Returns the id of the sequence it opened.
        ''' </summary>
        Public Function StartSequence(ByVal aText As String, ByVal aType As RTAuditTrailEventType, ByVal aTarget As RTAuditTrailEventTarget) As String
            Throw New NotImplementedException()
        End Function

        Public Function IsSequenceOpened(ByVal aSequence As String) As Boolean
            Throw New NotImplementedException()
        End Function

        Public Sub EndSequence(ByVal aSequence As String)
            Throw New NotImplementedException()
        End Sub

    End Class

    ''' <summary>
    ''' Helpers for parameter paths.
    ''' </summary>
    Public Class CRTParameterPath

        Public Shared Function CombinePaths(ByVal aPath1 As String, ByVal aPath2 As String) As String
            Throw New NotImplementedException()
        End Function

        Public Shared Sub SupplyLeadingSeparator(ByRef aPath As String)
            Throw New NotImplementedException()
        End Sub

        Public Shared Sub SupplyTrailingSeparator(ByRef aPath As String)
            Throw New NotImplementedException()
        End Sub

    End Class

End Namespace
