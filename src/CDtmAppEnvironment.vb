' Adapts the data model's application environment to a DTM runtime context. Nearly every member
' forwards to the CRTContext given at construction, covering event logging, message display,
' tracing, configuration lookups and property stores. Clones made through Clone reuse the source's
' runtime context and property-store table, so the same name and persistence flag give back the
' same store object from any of them. DisplayMessage falls back to error logging when no FDT
' container is present.
Imports ICS.Libraries.EventLog
Imports MIDETRA.DTM.Model.DataModel
Imports MIDETRA.DTM.Model.PrivateFunctions
Imports MIDETRA.DTM.GUI.Interface.Remoting
Imports System.Windows.Forms
Imports MIDETRA.DTM.Global.Tracing
Imports MIDETRA.DTM.FDT.Runtime

<System.Runtime.InteropServices.ComVisible(False)> _
Public Class CDtmAppEnvironment
	Inherits MIDETRA.DTM.Model.DataModel.CAppEnvironment
	Implements IGUIAppEnvironment
	
	Protected m_RtContext As CRTContext
	''' <summary>
	''' Cache of property stores keyed by name plus persistence flag; clones share this table by
	''' reference.
	''' </summary>
	Private m_PropertyStores As Hashtable
	
	Public Sub New(ByVal aRtContext As CRTContext)
		MyBase.New()
		m_RtContext = aRtContext
		m_PropertyStores = New Hashtable
	End Sub
	
	Protected Sub New(ByVal aEnvironment As CDtmAppEnvironment, ByVal aComServer As ICommunication, ByVal aDatabaseProvider As IDatabaseProvider)
		MyBase.New(aEnvironment, aComServer, aDatabaseProvider)
		m_RtContext = aEnvironment.m_RtContext
		' The table is shared, not copied, so a store created through a clone is found later
		' through the source and the other way round.
		m_PropertyStores = aEnvironment.m_PropertyStores
	End Sub
	
	
	''' <summary>
	''' Only the references are dropped here; the shared context and store table are not disposed,
	''' since clones still hold the same references.
	''' </summary>
	Protected Overrides Sub Dispose(ByVal disposing As Boolean)
		If disposing Then
			m_RtContext = Nothing
			m_PropertyStores = Nothing
		End If
		MyBase.Dispose(disposing)
	End Sub
	
	Public Overrides Function CreateEventLog() As IEventLog
           ' The default True means tracing is active when the key is absent; only an explicit
           ' false value returns Nothing.
           If Not CBool(GetConfigValue("Trace.TraceDataModelErrors", True)) Then Return Nothing
           Return New CDtmEventTracer(m_RtContext.Tracer.TraceService)
       End Function

       Public Overrides ReadOnly Property MainAssembly() As System.Reflection.Assembly
           Get
               ' Yields the assembly defining the runtime type of the DTM interface object, not
               ' necessarily the one holding this class.
               Return System.Reflection.Assembly.GetAssembly(m_RtContext.DtmInterface.GetType)
           End Get
       End Property

	Public Overrides Function Clone(ByVal aComServer As ICommunication, ByVal aDatabaseProvider As IDatabaseProvider) As CAppEnvironment
		Return New CDtmAppEnvironment(Me, aComServer, aDatabaseProvider)
	End Function
	
	Public Overrides Function ShowMessage(ByVal aMsgText As String, ByVal aTitle As String, ByVal aButtons As MessageBoxButtons, ByVal aIcon As MessageBoxIcon, ByVal aDefButton As MessageBoxDefaultButton) As DialogResult
           Return DisplayMessage(aMsgText, aTitle, aButtons, aIcon, aDefButton)
       End Function

       Public Overrides Sub TraceMessage(ByVal a_strMessage As String, ByVal a_severity As TSeverity)
           Dim lSeverity As ITracer.RTSeverity

           ' Any severity not matched below, including an informational one, is reported as
           ' RTSINFO.
           Select Case a_severity
               Case TSeverity.ERROR
                   lSeverity = ITracer.RTSeverity.RTSERR
               Case TSeverity.WARNING
                   lSeverity = ITracer.RTSeverity.RTSWARN
               Case TSeverity.DEBUG
                   lSeverity = ITracer.RTSeverity.RTSDEBUG
               Case TSeverity.HIGHLIGHT
                   lSeverity = ITracer.RTSeverity.RTSHIGHLIGHT
               Case Else
                   lSeverity = ITracer.RTSeverity.RTSINFO
           End Select
           m_RtContext.Tracer.ReportMessage(a_strMessage, lSeverity)
       End Sub

       Public Overrides Function GetPropertyStore(ByVal a_strName As String, ByVal a_bPersistent As Boolean) _
           As IPropertyStore
           Dim lKey As String
           Dim lStore As CDtmPropertyStore
           Dim lPropBag As Hashtable

           ' Example: name "Settings" with persistent True gives key "Settings?persistent=True",
           ' so one name yields separate stores for persistent and transient use.
           lKey = String.Format("{0}?persistent={1}", a_strName, a_bPersistent.ToString)
           lStore = m_PropertyStores.Item(lKey)
           If Not lStore Is Nothing Then Return lStore
           lPropBag = Nothing
           If a_bPersistent Then
               lPropBag = m_RtContext.PersistMan.ReadProperty(a_strName, Nothing)
               If lPropBag Is Nothing Then
                   ' When nothing is persisted yet, an empty table is written and then read back,
                   ' so the store is built from what the persistence manager returns; the last
                   ' flag passed is the negation of HaveLocked.
                   m_RtContext.PersistMan.WriteProperty(a_strName, New Hashtable, Nothing, Not m_RtContext.DtmDataState.HaveLocked)
                   lPropBag = m_RtContext.PersistMan.ReadProperty(a_strName, Nothing)
               End If
           Else
               ' Transient stores start empty and exist only in the cache, so their contents are
               ' gone once the cache is released.
               lPropBag = New Hashtable
           End If
           lStore = New CDtmPropertyStore(lPropBag, m_RtContext.Tracer)
           m_PropertyStores.Add(lKey, lStore)
           Return lStore
       End Function

       Public Overrides ReadOnly Property PrivateDialogEnabled() As Boolean
           Get
               Return m_RtContext.PrivateDialogEnabled
           End Get
       End Property

       Public Overrides ReadOnly Property AppropriateGuiLabel() As String
           Get
               Return m_RtContext.GetAppropriateGuiLabel()
           End Get
       End Property

	Public Overloads Function DisplayMessage(ByVal aMsgText As String, Optional ByVal aTitle As String = Nothing, Optional ByVal aButtons As MessageBoxButtons = MessageBoxButtons.OK, Optional ByVal aIcon As MessageBoxIcon = MessageBoxIcon.Exclamation, Optional ByVal aDefButton As MessageBoxDefaultButton = MessageBoxDefaultButton.Button1, Optional ByVal aHelpFile As String = Nothing, Optional ByVal aHelpContext As String = Nothing) As DialogResult Implements IGUIAppEnvironment.DisplayMessage
           ' Without an FDT container to show a dialog, the text is logged and None is returned,
           ' so callers must treat None as not shown.
           If m_RtContext.FDTContainer Is Nothing OrElse m_RtContext.FDTContainer.FdtContainer Is Nothing Then
               LogErrorMessage(aMsgText)
               Return System.Windows.Forms.DialogResult.None
           End If
               Return m_RtContext.DisplayMessage(aMsgText, aTitle, aButtons, aIcon, aDefButton, aHelpFile, _
                                                 aHelpContext)
	End Function
	
	Public Sub LogErrorMessage(ByVal aMsgText As String) Implements IGUIAppEnvironment.LogErrorMessage
		m_RtContext.LogErrorMessage(aMsgText)
	End Sub
	
	Public Overrides ReadOnly Property AppPath() As String Implements IGUIAppEnvironment.ApplicationPath
		Get
			AppPath = m_RtContext.XmlHelpers.AppPath
		End Get
       End Property

       Public Overrides Function GetConfigValue(ByVal aKey As String, ByVal aDefaultValue As Object) As Object Implements IGUIAppEnvironment.GetConfigValue
           ' The DTM interface must be a CDtmBusiness; any other type makes this cast throw.
           Return CType(m_RtContext.DtmInterface, CDtmBusiness).DTMConfigFile.GetConfigValue(aKey, aDefaultValue)
       End Function

       ''' <summary>
       ''' These explicit interface members return the same values as the public overrides above,
       ''' keeping both views consistent.
       ''' </summary>
       Private ReadOnly Property IGUIAppEnvironment_PrivateDialogEnabled() As Boolean _
           Implements IGUIAppEnvironment.PrivateDialogEnabled
           Get
               Return m_RtContext.PrivateDialogEnabled
           End Get
       End Property

       Private ReadOnly Property IGUIAppEnvironment_AppropriateGuiLabel() As String _
           Implements IGUIAppEnvironment.AppropriateGuiLabel
           Get
               Return m_RtContext.GetAppropriateGuiLabel()
           End Get
       End Property
   End Class
