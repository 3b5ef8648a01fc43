Imports System.Xml
Imports System.Windows.Forms
Imports Jigfdt.Fdt100
Imports MIDETRA.DTM.FDT.Runtime
Imports MIDETRA.DTM.DeviceDTM.Business.Remoting
Imports Remoting = MIDETRA.DTM.DeviceDTM.Business.Remoting
Imports System.Runtime.InteropServices


''' <summary>
''' Base class for a DTM business logic
''' </summary>
''' <remarks>The CDtmBusiness implements persistence and remoting related methods, as well as a trace service</remarks>
<System.Runtime.InteropServices.ComVisible(False)> _
Public MustInherit Class CDtmBusiness
  Inherits CDtmInterface
  Implements IRTPersist

    ''' <summary>
    ''' These keys are stored in saved projects; renaming them makes existing projects load both
    ''' language IDs as 0.
    ''' </summary>
    Private Const FRAME_LANGID_PROPERTY_NAME As String = "DtmBusiness.FrameLanguageId"
    Private Const DTM_LANGID_PROPERTY_NAME As String = "DtmBusiness.DTMLanguageId"

#Region "Private fields"
  'Tracing object
  Private m_TraceService As [Global].Tracing.CTraceService

  'Configuration file object
  Private m_DtmConfig As CDtmConfigFile

  'Flag that specifies that the tracer shall be closed or not
  Private m_bCloseTracer As Boolean
#End Region

    'GUI observer object
    Protected m_GuiObserver As Remoting.CDtmGUIObserver = Nothing

    ''' <summary>
    ''' This object does not derive from CFrameSynchronizer, but it still has a similar behaviour regarding Language Id.
    ''' 
    ''' The DTM may not modify the language ID of the iFDT. The requirement is as follows:
    '''   - When in DtmEvent (DTM_EVENT_PROJECT_OPEN) the DTM shall send SetLanguage(Language0).
    '''   - The DTM shall save Language0 to the XML form.
    '''   - When DemoDtm_XML_ClassInitialize is executed it shall read Language0 from the XML form and shall send this LanguageID to SetLanguage.
    '''   - When DemoDtm is opened once again, even without any initialization, everything shall work as before.
    '''
    ''' Actually, we cannot get DtmEvent(DTM_EVENT_PROJECT_OPEN) during FDT_DTM_STATUS_INIT. iFDT.FdtState == FDT_DTM_STATUS_RUN.
    ''' But the DTM can send SetLanguage anytime from FDT_DTM_STATUS_INIT to FDT_DTM_STATUS_RUN
    ''' Implement a procedure to process SetLanguage after FDT_DTM_STATUS_RUN:
    '''   Keep SetLanguage until DtmEvent(DTM_EVENT_PROJECT_OPEN)
    '''   After DtmEvent(DTM_EVENT_PROJECT_OPEN), check if we need to send SetLanguage.
     ''' </summary>
    Protected m_CurrentFrameLanguageId As Integer
    Protected m_CurrentDTMLanguageId As Integer

    ''' <summary>
    ''' Constructor
    ''' </summary>
    Public Sub New(ByVal aRtContext As CRTContext, _
                   ByVal aInstallationPath As String)
        MyBase.New(aRtContext)

        ' The tracer does not exist yet, so a path failure is shown in a message box and rethrown,
        ' which aborts construction.
        Try
            Call Me.InitializePaths(aInstallationPath)
        Catch ex As Exception
            Dim methodName As String = Me.GetType.FullName & "." & System.Reflection.MethodBase.GetCurrentMethod.Name
            MsgBox(ex.GetType.Name & " at " & methodName & vbCrLf & ex.Message, MsgBoxStyle.Critical)
            Throw
        End Try

        'initialize context
        aRtContext.DtmInterface = Me

        'initialize tracer with the default source; this guy is re-used by both business layer or GUI layer
        m_TraceService = New [Global].Tracing.CTraceService()
        'replace the default source prefix
        m_TraceService.SourcePrefix = "DTM (unnamed) "
        ' Messages of Error severity or above are forwarded to the frame's error log through
        ' TracedMessage.
        m_TraceService.MessageDelegate = AddressOf TracedMessage
        RTContext.Tracer.TraceService = m_TraceService
        RTContext.Tracer.LeaveMethodDelegate = AddressOf OnLeaveMethod
        ' The tracer is closed only after FDT_DTM_STATUS_CLOSE, once the outermost traced method
        ' returns (see OnLeaveMethod).
        m_bCloseTracer = False

        'set default value for trace filters
        m_TraceService.Destination = [Global].Tracing.CTraceService.TraceDestination.None
        m_TraceService.SeverityFilter = [Global].Tracing.ITracer.RTSeverity.Error

        m_TraceService.LogName = "MIDETRA_DTM-Master"
        ' 256 KB, matching the default of Trace.EnsuredLogSizeInKB below.
        m_TraceService.EnsuredLogSize = 1024 * TRACE_ENSURED_LOGSIZE_IN_KB_DEF

        ''read trace parameters from configuration file
        Dim assemblyName As String = System.Reflection.Assembly.GetAssembly(Me.GetType).GetName.Name
        ' The file name is the assembly name of the concrete derived type plus ".xml", searched in
        ' XMLFormPath, so InitializePaths must already have run.
        Me.m_DtmConfig = New CDtmConfigFile(Tracer, RTContext.XmlHelpers.XMLFormPath, assemblyName)
        m_TraceService.Destination = CType(Me.m_DtmConfig.GetConfigValue("Trace.Destination", [Global].Tracing.CTraceService.TraceDestination.None), [Global].Tracing.CTraceService.TraceDestination)
        m_TraceService.SeverityFilter = CType(Me.m_DtmConfig.GetConfigValue("Trace.Level", [Global].Tracing.ITracer.RTSeverity.Error), [Global].Tracing.ITracer.RTSeverity)

        ' Filters above Debug use a null indent character; Debug and below indent with dots.
        If (m_TraceService.SeverityFilter > [Global].Tracing.ITracer.RTSeverity.[Debug]) Then
            'indent with a null character when the filter level is severe enough
            m_TraceService.IndentChar = vbNullChar
        Else
            m_TraceService.IndentChar = "."c
        End If

        'input source may be a complete path including folder     
        Dim nameLogFile As String = CStr(Me.m_DtmConfig.GetConfigValue("Trace.LogName", "MIDETRA_DTM-Master"))
        ' Allows names such as "%TEMP%\MyTrace".
        nameLogFile = Environment.ExpandEnvironmentVariables(nameLogFile)

        'if trace is not asked with a log file, keep the file name only!!!
        If m_TraceService.Destination = [Global].Tracing.CTraceService.TraceDestination.LogFile Then
            Dim fileFolder As String = System.IO.Path.GetDirectoryName(nameLogFile)
            If (fileFolder = String.Empty) Then
                nameLogFile = System.IO.Path.Combine(RTContext.XmlHelpers.AppDataPath, nameLogFile)
            Else
                If (System.IO.Directory.Exists(fileFolder) = False) Then
                    Try
                        System.IO.Directory.CreateDirectory(fileFolder)
                    Catch ex As Exception
                    End Try
                End If
            End If

            'Set file extension wtih default if none
            If (System.IO.Path.GetExtension(nameLogFile) = String.Empty) Then
                nameLogFile = nameLogFile & ".log"
            End If
        Else
            ' For any other destination only the file name part is kept.
            nameLogFile = System.IO.Path.GetFileName(nameLogFile)
        End If
        m_TraceService.LogName = nameLogFile

        ' The setting is in kilobytes: 512 gives 524288 bytes; the default 256 gives 262144.
        m_TraceService.EnsuredLogSize = 1024 * CType(Me.m_DtmConfig.GetConfigValue("Trace.EnsuredLogSizeInKB", TRACE_ENSURED_LOGSIZE_IN_KB_DEF), Integer)

        'overwrite the default value for 750 args
        If RTContext.Tracer IsNot Nothing Then
            ' Arguments longer than this are shortened in trace output; the default is 750
            ' characters.
            RTContext.Tracer.MaxArgumentLength = CType(Me.m_DtmConfig.GetConfigValue("Trace.MaxArgumentLength", TRACE_MAX_ARGUMENT_LENGTH_DEF), Integer)
        End If

        'initialize iFDT's Async flags
        RTContext.AsyncSaveBehavior = CType(Me.m_DtmConfig.GetConfigValue("FDT.AsyncSaveBehavior", False), Boolean)
        'load the option for going offline; it is read every time a request is made to go offline
        RTContext.AcceptCommRequestWhileGoingOffline = CType(Me.m_DtmConfig.GetConfigValue("FDT.AcceptCommRequestWhileGoingOffline", True), Boolean)

        'load the watchdog timer for the communicator iFDT
        RTContext.Communicator.WatchDogTimeout = CType(Me.m_DtmConfig.GetConfigValue("FDT.CommunicationTimeout", FDT_COMMUNICATION_TIMEOUT_DEF), Integer) * 1000

        RTContext.DtmDataState.TransientAfterDataSetStateChanged = CType(m_DtmConfig.GetConfigValue("FDT.TransientAfterDataSetStateChange", True), Boolean)

        'Trace the beginning / end of a session
        Dim title As String = [Global].Tracing.CMethodTracer.GetAssemblyTitle(Me.GetType.Assembly)
        ' Example: "########## My DTM : Start Trace ##########", preceded by a line break.
        m_TraceService.StartLine = Environment.NewLine + New String("#"c, 10) + " " + title & " : Start Trace " + New String("#"c, 10)
        m_TraceService.EndLine = New String("#"c, 10) + " " + title & " : End Trace " + New String("#"c, 10) + Environment.NewLine

        m_GuiObserver = New Remoting.CDtmGUIObserver()

        ' Registers this object under the concrete type's full name with the data-state object.
        RTContext.DtmDataState.RegisterPersistObject(Me, Me.GetType.FullName, Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Clean file names, because Windows has many characters not allowed
    ''' </summary>
    Private Function CleanFileName(aFileName As String, Optional aSubstituteChar As Char = "_"c) As String
        ' In Visual Basic the backslash is literal and "" is one quote. Each listed character is
        ' replaced, e.g. "A/B:C" becomes "A_B_C".
        Dim notAllowedChars As String = "\/:*?\""<>|"
        For i As Integer = 0 To notAllowedChars.Length - 1
            If (aFileName.IndexOf(notAllowedChars.Chars(i)) >= 0) Then
                aFileName = aFileName.Replace(notAllowedChars.Chars(i), aSubstituteChar)
            End If
        Next

        Return aFileName
    End Function

    ''' <summary>
    ''' Initialize the business logic
    ''' </summary>
    ''' <returns>True if the business layer could be initialized correctly</returns>
    Protected Overridable Function InitBusiness() As Boolean
        ' Called on FDT_DTM_STATUS_INIT; the return value is not checked by DtmEvent.
        Return True
    End Function

    ''' <summary>
    ''' Terminate the business logic
    ''' </summary>
    Protected Overridable Sub TerminateBusiness()
    End Sub

    ''' <summary>
    ''' Closing at call depth 0 lets the outermost method finish tracing, including the end line,
    ''' before the log is closed.
    ''' </summary>
    Protected Sub OnLeaveMethod(ByVal aLeftMethod As Reflection.MethodBase, ByVal aRemainingCallDepth As Integer)
        'test the close trace option
        If (Me.m_bCloseTracer AndAlso (aRemainingCallDepth = 0)) Then
            m_TraceService.Close()
            m_bCloseTracer = False
        End If
    End Sub

    Protected Overridable Sub TracedMessage(ByVal aMessage As String, _
                                            ByVal aSeverity As [Global].Tracing.ITracer.RTSeverity, _
                                            ByVal aSource As String)

        ' Only Error and more severe messages reach the frame; lower severities stay in the trace.
        If (aSeverity >= [Global].Tracing.ITracer.RTSeverity.Error) Then
            RTContext.LogErrorMessage(aSource & ":" & Environment.NewLine & aMessage)
        End If

    End Sub

    ''' <summary>
    ''' Initialize all necessary paths to parse XML user files
    ''' </summary>
    Protected Overridable Sub InitializePaths(ByVal aInstallationPath As String)
        ' --------------------------------------------------------------------------------------------------------------
        ' locate folder containing default/shared XML files of the fdt base class
        ' Normally, it is located outside the sub-tree of the current Dtm!!!
        ' The methodology to locate the shared XML files like Base.FDT.xml is the following:
        ' (a) This business-assembly has been installed into a DTM Folder (GAC must not be considered because DTM's cannot be stored in GAC and a similar issue applies to Application-Folder)
        ' (b) The method is moving up through the folder structure until a shared XML folder has been found
        ' ( just take care of this issue: the business-assembly resides in a sub-folder called Business and reading the assembly gets from VS-reference settings a copy of the original assembly )
        ' --------------------------------------------------------------------------------------------------------------
        Dim uriCodeBase As New Uri(System.Reflection.Assembly.GetAssembly(Me.GetType.BaseType).CodeBase)
        Dim baseFolder As String = System.IO.Path.GetDirectoryName(uriCodeBase.LocalPath)        ' --- CodeBase is the location of the assembly BEFORE the call of shadow-copy ---
        Dim subTreeSharedXMLFiles As String
        ' At each level XMLData\Runtime is tried first, then FDT\Runtime\XMLData. An empty result
        ' means neither was found up to the root.
        While True
            subTreeSharedXMLFiles = System.IO.Path.Combine(baseFolder, "XMLData\Runtime")
            If Not System.IO.Directory.Exists(subTreeSharedXMLFiles) Then
                subTreeSharedXMLFiles = System.IO.Path.Combine(baseFolder, "FDT\Runtime\XMLData")
            End If

            If System.IO.Directory.Exists(subTreeSharedXMLFiles) Then
                Exit While
            Else
                Dim previousFolder As String = baseFolder
                baseFolder = System.IO.Path.GetDirectoryName(baseFolder)
                ' GetDirectoryName returns Nothing at a root such as "C:\", which ends the walk.
                If (baseFolder Is Nothing) OrElse (previousFolder.Length = baseFolder.Length) Then
                    subTreeSharedXMLFiles = String.Empty
                    Exit While
                End If
            End If
        End While

        ' --------------------------------------------------------------------------------------------------------------
        ' locate XMLData folder
        ' The search starts from the installation path and moves up through the parent folders
        ' until a folder containing the XMLData folder has been found.
        ' If the shared XML folder has not been found yet, it is looked for on the way as well.
        ' --------------------------------------------------------------------------------------------------------------
        Dim xmlDataFolder As String = aInstallationPath
        ' A second upward walk from the installation path. If no folder with XMLData is found,
        ' xmlDataFolder stays the installation path.
        baseFolder = xmlDataFolder
        While True
            ' Only when the first search failed is XMLData\Runtime also tried at each level on the
            ' way up.
            If subTreeSharedXMLFiles = String.Empty Then
                subTreeSharedXMLFiles = System.IO.Path.Combine(baseFolder, "XMLData\Runtime")
                If System.IO.Directory.Exists(subTreeSharedXMLFiles) Then
                    Me.RTContext.XmlHelpers.SharedXMLFormPath = subTreeSharedXMLFiles
                Else
                    subTreeSharedXMLFiles = String.Empty
                End If
            End If

            Dim xmlDataSubTree As String = System.IO.Path.Combine(baseFolder, "XMLData")
            If System.IO.Directory.Exists(xmlDataSubTree) Then
                xmlDataFolder = baseFolder
                Exit While
            Else
                Dim previousFolder As String = baseFolder
                baseFolder = System.IO.Path.GetDirectoryName(baseFolder)
                If (baseFolder Is Nothing) OrElse (previousFolder.Length = baseFolder.Length) Then
                    Exit While
                End If
            End If
        End While

        ' --------------------------------------------------------------------------------------------------------------
        ' where should user-imprinted XML files be located?
        ' --------------------------------------------------------------------------------------------------------------
        Dim asm As Reflection.Assembly = Me.GetType.Assembly
        ' Result is %APPDATA%\<company>\<title>. Both attributes must be present on the derived
        ' type's assembly, otherwise reading Company or Title fails and the constructor reports
        ' and rethrows.
        Dim userImprintPath As String = System.Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)
        userImprintPath = System.IO.Path.Combine(userImprintPath, CleanFileName(CType(Attribute.GetCustomAttribute(asm, GetType(Reflection.AssemblyCompanyAttribute)), Reflection.AssemblyCompanyAttribute).Company))
        userImprintPath = System.IO.Path.Combine(userImprintPath, CleanFileName(CType(Attribute.GetCustomAttribute(asm, GetType(Reflection.AssemblyTitleAttribute)), Reflection.AssemblyTitleAttribute).Title))
        If (System.IO.Directory.Exists(userImprintPath) = False) Then
            Try
                System.IO.Directory.CreateDirectory(userImprintPath)
            Catch ex As System.Exception
                ' If the folder cannot be created, AppDataPath keeps its previous value.
                userImprintPath = Nothing
            End Try
        End If

        ' --------------------------------------------------------------------------------------------------------------
        ' Initializes XML-helper class
        ' --------------------------------------------------------------------------------------------------------------
        With Me.RTContext.XmlHelpers
            ' May be String.Empty when no shared folder was found by either search.
            .SharedXMLFormPath = subTreeSharedXMLFiles                          ' ... will imprint the current Sub-Folder SharedXMLFiles
            .XMLFormPath = System.IO.Path.Combine(xmlDataFolder, "XMLData")     ' ... should be the XML form path
            .AppPath = xmlDataFolder                                            ' ... will imprint this folder to modify FDT-XML
            If (userImprintPath IsNot Nothing) Then                             ' ... will imprint this folder to all XML files except FDT-XML
                .AppDataPath = userImprintPath
            End If
        End With
    End Sub

    ''' <summary>
    ''' Method to initialize the DTM with the initial environment; it is called by the frame when a new DTM is instantiated
    ''' </summary>
    ''' <param name="SystemTag">System tag</param>
    ''' <param name="container">FDT container that must be used to store the DTM containers</param>
    ''' <returns>True if the DTM receives correctly its assigned port, false else</returns>
    Protected Overrides Function IDtm_Environment(ByVal SystemTag As String, ByVal container As Jigfdt.Fdt100.IFdtContainer) As Boolean
        Dim bRc As Boolean = False
        Tracer.EnterMethod(Reflection.MethodBase.GetCurrentMethod, SystemTag, container)

        Try
            ' Trace lines now carry the system tag, e.g. "DTM Dev1 ".
            m_TraceService.SourcePrefix = "DTM " + SystemTag + " "
            bRc = MyBase.IDtm_Environment(SystemTag, container)
        Catch ex As Exception
            Tracer.ReportException(ex)
        Finally
            Tracer.LeaveMethod(bRc)
        End Try

        Return bRc
    End Function

    ''' <summary>
    ''' Interface Dtm.SetLanguage must be overriden, to set the Tracer language ID
    ''' </summary>
    ''' <param name="LanguageId">LCID specifying the language chosen by the user</param>
    ''' <returns>True if the language could be set, false else.</returns>
    ''' <remarks>When in FDT_DTM_STATUS_INIT the DTM sends SetLanguage, the call is delayed until
    ''' FDT_DTM_STATUS_RUN; then, after OnProjectOpen, we check if we need to send SetLanguage.</remarks>
    Protected Overrides Function IDtm_SetLanguage(ByVal LanguageId As Integer) As Boolean
        Dim bRc As Boolean = False
        Tracer.EnterMethod(Reflection.MethodBase.GetCurrentMethod, LanguageId)

        Try
            Dim bDelaySetLanguage As Boolean = True

            ' The base is called only for an ID different from the last frame language. On success
            ' both fields take the language the context actually applied.
            If (LanguageId <> m_CurrentFrameLanguageId) Then
                bRc = MyBase.IDtm_SetLanguage(LanguageId)

                If bRc Then
                    ' iFDT may set DTM.SetLanguage(LanguageId) based on the
                    ' language ID(s) stored in XML from persistency. If bRc = TRUE, then do not delay.
                    m_CurrentFrameLanguageId = RTContext.CurrentLanguageId
                    m_CurrentDTMLanguageId = RTContext.CurrentLanguageId
                    bDelaySetLanguage = False
                End If
            Else
                ' Repeating the current frame language succeeds without calling the base.
                bRc = True
            End If

            ' When the request was not applied and the context differs from the remembered DTM
            ' language, that language is set again. The result of this call does not change bRc.
            If bDelaySetLanguage AndAlso (RTContext.CurrentLanguageId <> m_CurrentDTMLanguageId) Then
                ' Do not call RTContext.SetLanguage()! As mentioned in the DTM Design, IDtm_SetLanguage()
                ' is not called by iFDT. But DTM can send DTM.SetLanguage after FDT_DTM_STATUS_INIT
                ' and details of the procedure how to process this call are known only by the DTM.
                MyBase.IDtm_SetLanguage(m_CurrentDTMLanguageId)
                m_CurrentDTMLanguageId = RTContext.CurrentLanguageId
            End If

        Catch ex As Exception
            Tracer.ReportException(ex)
        Finally
            Tracer.LeaveMethod(bRc)
        End Try

        Return bRc
    End Function

    ''' <summary>
    ''' Public method that can be called by the frame to ask the user if a dtm shall be removed
    ''' </summary>
    Protected Overrides Function IDtm_PrepareToDelete() As Boolean
        Tracer.EnterMethod(Reflection.MethodBase.GetCurrentMethod)

        Dim bRc As Boolean = False
        Try
            ' Deletion is refused, and False returned, while any GUI is registered with the
            ' observer.
            If Me.m_GuiObserver.RegisteredGuiCount > 0 Then Return bRc
            bRc = MyBase.IDtm_PrepareToDelete()
        Catch ex As Exception
            Tracer.ReportException(ex)
        Finally
            Tracer.LeaveMethod(bRc)
        End Try

        Return bRc
    End Function

    Public Overrides Sub DtmEvent(ByVal aEvent As CRTDtmInterface.RTDtmEventType, _
                                  Optional ByVal aEventParameter As Object = Nothing)

        ' INIT starts and CLOSE ends the business logic; CLOSE also schedules the tracer close for
        ' when the call stack unwinds.
        Select Case aEvent
            Case RTDtmEventType.StatusChanged
                Select Case Me.FdtState
                    Case CRTDtmInterface.RTDtmFdtState.FDT_DTM_STATUS_INIT
                        Call Me.InitBusiness()

                    Case CRTDtmInterface.RTDtmFdtState.FDT_DTM_STATUS_CLOSE
                        Call Me.TerminateBusiness()
                        'dump the trace "STOP" message before it gets closed
                        Me.m_bCloseTracer = True

                    Case Else
                        'do nothing in this balance
                End Select


            ' Remembers the language active when the project opens, so a later SetLanguage can
            ' restore it.
            Case RTDtmEventType.ProjectOpen
                ' check if we need to send SetLanguage.
                ' see also documentation in InitNew()
                m_CurrentDTMLanguageId = RTContext.CurrentLanguageId

            Case Else
                'do nothing in this balance
        End Select

        'final call; now service remoting clients
        MyBase.DtmEvent(aEvent, aEventParameter)
    End Sub

#Region "Misc. public properties"
    ''' <summary>
    ''' Return the DTM configuration file object
    ''' </summary>
    Public ReadOnly Property DTMConfigFile() As CDtmConfigFile
        Get
            Return Me.m_DtmConfig
        End Get
    End Property

#End Region

#Region "IRTPersist implementation"
    ''' <summary>
    ''' Initialize this object upon InitNew
    ''' </summary>
    Public Overridable Overloads Sub InitNew(ByVal aDtmInit As CRTDtmInit) Implements IRTPersist.InitNew
        ' Zero makes the first SetLanguage with any other ID reach the base.
        m_CurrentFrameLanguageId = 0
        m_CurrentDTMLanguageId = Me.RTContext.CurrentLanguageId
    End Sub

    ''' <summary>
    ''' Initialize this object from a property bag
    ''' </summary>
    ''' <param name="aPropBag">Source property bag</param>
    Public Overridable Sub ReadFromPropBag(ByVal aPropBag As CRTPropertyBag) Implements IRTPersist.ReadFromPropBag
        ' Missing keys, as in projects saved without them, read as 0.
        m_CurrentFrameLanguageId = CType(aPropBag.ReadProperty(FRAME_LANGID_PROPERTY_NAME, 0), Integer)
        m_CurrentDTMLanguageId = CType(aPropBag.ReadProperty(DTM_LANGID_PROPERTY_NAME, 0), Integer)
    End Sub

    ''' <summary>
    ''' Write this object to a property bag
    ''' </summary>
    ''' <param name="aPropBag">Target property bag</param>
    Public Overridable Sub WriteToPropBag(ByVal aPropBag As CRTPropertyBag) Implements IRTPersist.WriteToPropBag
        aPropBag.WriteProperty(FRAME_LANGID_PROPERTY_NAME, m_CurrentFrameLanguageId, 0)
        aPropBag.WriteProperty(DTM_LANGID_PROPERTY_NAME, m_CurrentDTMLanguageId, 0)
    End Sub
#End Region


End Class
