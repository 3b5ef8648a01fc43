' Runs device communication for a device-type DTM on top of the transaction-server base class and
' serves its data to GUIs. Read and write command lists go one of two ways. A complete list
' becomes a parameter upload or download through the runtime's online-parameter object. A partial
' list runs through a transaction group kept per server invoke id. In both cases this server is
' passed as the progress listener, with the command list as extra data. OnProcessProgress and
' OnProcessFinished therefore get the list back and route it to the matching finish handler, which
' calls ExecuteCompleted and clears the GUI busy state. Client transactions, keyed by client
' invoke id, tie read/write requests to their listeners. Startup must run before any transaction,
' because it creates both lookup tables.
Option Strict Off
Option Explicit On

Imports MIDETRA.DTM.Model.DataServer
Imports MIDETRA.DTM.Model.DataModel
Imports ICS.Libraries.Core
Imports MIDETRA.DTM.Model.PrivateFunctions
Imports MIDETRA.DTM.Model.CommunicationModel
Imports MIDETRA.DTM.FDT.Runtime
Imports MIDETRA.DTM.FDT.Runtime.Comm
Imports ICS.Libraries.ProcessModel
Imports MIDETRA.DTM.Global.Tracing
Imports System.Reflection
Imports MIDETRA.DTM.GUI.Interface.Remoting
Imports MIDETRA.DTM.DeviceDTM.Business.Remoting

<System.Runtime.InteropServices.ComVisible(False)> Public Class CDtmServer
	Inherits CTransServer
	Implements IGUIDataServer, IRTProgress

       ''' <summary>
       ''' Bit values tested by DoSaveRequest against the configured FDT.AutoSaveRequest mask;
       ''' UpDownLoad uses bit 4, so a config value of 0 disables every requester.
       ''' </summary>
       <Flags()> Public Enum AutoSaveRequestLevels
           None = 0
           UpDownLoad = 4
       End Enum

       'file names
       Private Const DATAMODELFILENAME As String = "DTMDataModel.xml"

	'object variables
	Private m_DtmServerContext As CDtmServerContext = Nothing

	'members
       Private m_CurrentLanguage As Integer = 0
	''' <summary>
	''' Transaction groups keyed by server invoke id. ExecuteTransGroup adds or reuses an entry,
	''' OnTransGroupFinished removes it, and CancelExecutingCommandList looks it up. The table is
	''' created in Startup or in the sub-server constructor.
	''' </summary>
	Private m_TransGroups As Hashtable = Nothing
	''' <summary>
	''' CClientTransaction objects keyed by client invoke id, holding the listener and the audit
	''' trail text. TriggerReadWrite and ReadDeviceStatus add them; a failed start or
	''' IDeviceProvider_OnTransactionDone removes them.
	''' </summary>
	Private m_ClientTransactions As Hashtable = Nothing
       ''' <summary>
       ''' Application root used to resolve icon and image paths and as the base of DataModelPath.
       ''' </summary>
       Private m_RootPath As String = String.Empty
       ''' <summary>
       ''' Data model file path relative to m_RootPath when it lies below it, otherwise the full
       ''' path; CreateModelBase and DataModelPath use it together with m_RootPath.
       ''' </summary>
       Private m_RelDataModelPath As String = String.Empty
	''' <summary>
	''' Device identity built in Startup from the init data and handed to CreateModelBase;
	''' sub-servers copy the parent's reference.
	''' </summary>
	Private m_VersionDesc As CVersionDesc = Nothing
       ''' <summary>
       ''' Observer that fans GUI events out to registered GUIs; sub-servers copy this reference, so
       ''' their events reach the same GUIs.
       ''' </summary>
       Private m_GuiObserver As CDtmGUIObserver = Nothing

	'*** start of private methods
	Protected Sub New(ByVal aRtContext As CRTContext, ByVal aEnvironment As CAppEnvironment)
		' The base is built first with the environment; everything below depends on the runtime
		' context instead.
		MyBase.New(aEnvironment)
		Try
		m_DtmServerContext = New CDtmServerContext(aRtContext)
               m_RootPath = aRtContext.XmlHelpers.AppPath

               ' The data model file sits in the XML form folder; GetFullPath normalises it so the
               ' prefix test below compares like with like.
               Dim DataModelPath As String = System.IO.Path.GetFullPath(aRtContext.XmlHelpers.XMLFormPath & DATAMODELFILENAME)
               ' Case-insensitive prefix test. With root "C:\App\" and path
               ' "C:\App\Forms\DTMDataModel.xml", the stored value is "Forms\DTMDataModel.xml"; a
               ' file outside the root keeps its full path.
               If DataModelPath.ToLower.StartsWith(m_RootPath.ToLower) Then
                   m_RelDataModelPath = DataModelPath.Substring(m_RootPath.Length)
               Else
                   m_RelDataModelPath = DataModelPath
               End If

               ' Every change of the data set is broadcast to the GUIs as a client data set change
               ' through OnDataSetChanged.
               AddHandler m_DtmServerContext.DataSetChanged, AddressOf OnDataSetChanged
		Catch ex As Exception
			' Exceptions are traced and swallowed, so the object can exist with only part of its
			' fields set.
			aRtContext.Tracer.ReportException(ex, MethodBase.GetCurrentMethod())
		End Try
	End Sub

	''' <summary>
	''' Public entry point that builds the default environment from the runtime context; the
	''' transaction tables stay Nothing until Startup runs.
	''' </summary>
	Public Sub New(ByVal aRtContext As CRTContext)
		Me.New(aRtContext, New CDtmAppEnvironment(aRtContext))

	End Sub

	''' <summary>
	''' Clone constructor used by CloneSubServer; the sub-server shares settings with the parent but
	''' not its running transactions.
	''' </summary>
	Protected Sub New(ByVal aServer As CDtmServer)
		MyBase.New(aServer)
		Try
		    ' The sub-server gets a context of its own derived from the parent's, and fresh empty
		    ' tables below, so its groups and client ids never collide with the parent's.
		    m_DtmServerContext = New CDtmServerContext(aServer.m_DtmServerContext)
			m_CurrentLanguage = aServer.m_CurrentLanguage
			m_TransGroups = New Hashtable
			m_ClientTransactions = New Hashtable
			m_RootPath = aServer.m_RootPath
               m_RelDataModelPath = aServer.m_RelDataModelPath
			m_VersionDesc = aServer.m_VersionDesc
               m_GuiObserver = aServer.m_GuiObserver

               ' The sub-server subscribes to its own context's change event, not the parent's.
               AddHandler m_DtmServerContext.DataSetChanged, AddressOf OnDataSetChanged
		Catch ex As Exception
			' Tracing goes through the parent's context, because this object's context may not
			' have been created when the exception occurs.
			aServer.m_DtmServerContext.Tracer.ReportException(ex, MethodBase.GetCurrentMethod())
		End Try
	End Sub

	''' <summary>
	''' Marks the GUI as communicating and broadcasts the counter result as a data modification.
	''' Each path that starts communication calls this, and every finish or failure path calls
	''' ResetGuiCommInProgress to balance it.
	''' </summary>
	Private Sub SetGuiCommInProgress()
		If m_GuiObserver Is Nothing Then
			Exit Sub
		End If
		Try
			' The observer keeps a counter rather than a flag, so nested starts need the same
			' number of resets.
			Dim bResult As Boolean = m_GuiObserver.SetCommunicationInProgressCounter(CommunicationInProgressStates.InProgress)
			GUIEvent(IGUIObserver.GuiManEventType.GuiManEventDataModification, bResult)
		Catch ex As Exception
			m_DtmServerContext.Tracer.ReportException(ex, MethodBase.GetCurrentMethod())

		End Try
	End Sub

	''' <summary>
	''' Counterpart of SetGuiCommInProgress. It is called on failed starts and from the finish
	''' handlers, including their Finally blocks.
	''' </summary>
	Private Sub ResetGuiCommInProgress()
		If m_GuiObserver Is Nothing Then
			Exit Sub
		End If
		Try
               Dim bResult As Boolean = m_GuiObserver.SetCommunicationInProgressCounter(CommunicationInProgressStates.Idle)
               GUIEvent(IGUIObserver.GuiManEventType.GuiManEventDataModification, bResult)
		Catch ex As Exception
			m_DtmServerContext.Tracer.ReportException(ex, MethodBase.GetCurrentMethod())
		End Try
	End Sub

       ''' <summary>
       ''' Forwards a running percentage for one invoke id to the GUIs; the integer progress is
       ''' narrowed to Short for the event.
       ''' </summary>
       Private Sub GuiProcessProgress(ByVal aProgress As CCommunicationProgress, ByVal abIsPrivateFunc As Boolean)
           Dim strInvokeId As String = aProgress.InvokeId
           Dim bIsCyclic As Boolean = aProgress.IsCyclic
           Dim nCompleted As Integer = aProgress.Progress
           Try
               GUIEvent(IGUIObserver.GuiManEventType.GuiManEventProcessProgress, strInvokeId, CShort(nCompleted), bIsCyclic, abIsPrivateFunc)
           Catch ex As Exception
               m_DtmServerContext.Tracer.ReportException(ex, MethodBase.GetCurrentMethod())
           End Try
       End Sub

       ''' <summary>
       ''' Tells the GUIs that the process for this invoke id has ended by sending -1 as its
       ''' progress. It is called directly or queued through the input queue by its method name.
       ''' </summary>
       Private Sub GuiProcessFinished(ByVal aProgress As CCommunicationProgress, ByVal bAllParametersLoaded As Boolean, ByVal abIsPrivateFunc As Boolean)
           Dim strInvokeId As String = aProgress.InvokeId
           Dim bIsCyclic As Boolean = aProgress.IsCyclic
           Try
               GUIEvent(IGUIObserver.GuiManEventType.GuiManEventProcessProgress, strInvokeId, CShort(-1), bIsCyclic, abIsPrivateFunc)
               ' When the transfer read every parameter, the state is marked as loaded from the
               ' device; the property raises a state event only on an actual change.
               If bAllParametersLoaded Then
                   ParameterLoadedFromDevice = True
               End If
           Catch ex As Exception
               m_DtmServerContext.Tracer.ReportException(ex, MethodBase.GetCurrentMethod())
           End Try
       End Sub

	''' <summary>
	''' Resolves an icon file against the application root. It returns the full path only if the
	''' file exists; otherwise it logs a localized message naming the key and table and returns an
	''' empty string. An exception also yields an empty string.
	''' </summary>
	Private Function GetTableIconPath(ByVal aPath As String, ByVal aKey As String, ByVal aTable As String) As String
		Try
			Dim filePathName As String
               filePathName = CDtmTranslator.GetAbsolutePath(m_RootPath, aPath)
			If System.IO.File.Exists(filePathName) Then
				Return filePathName
               Else
                   'Image not found
                   Dim msg As String
                   msg = String.Format(GetLanguageText("GuiIdMsgNoImagePath"), aKey, aTable)
                   m_DtmServerContext.LogErrorMessage(msg)
			End If
		Catch ex As Exception
			m_DtmServerContext.Tracer.ReportException(ex, MethodBase.GetCurrentMethod())
		End Try
		Return String.Empty
	End Function

	''' <summary>
	''' Same resolution as GetTableIconPath, used for the company and device images from the main
	''' table.
	''' </summary>
	Private Function GetTableImagePath(ByVal aPath As String, ByVal aKey As String, ByVal aTable As String) As String
		Try
			Dim filePathName As String
			filePathName = CDtmTranslator.GetAbsolutePath(m_RootPath, aPath)
			If System.IO.File.Exists(filePathName) Then
				Return filePathName
			Else
				'Image not found
				Dim msg As String
				msg = String.Format(GetLanguageText("GuiIdMsgNoImagePath"), aKey, aTable)
                   m_DtmServerContext.LogErrorMessage(msg)
			End If
		Catch ex As Exception
			m_DtmServerContext.Tracer.ReportException(ex, MethodBase.GetCurrentMethod())
		End Try
		Return String.Empty
	End Function


	''' <summary>
	''' Accepts only absolute URIs with the http scheme. Empty text and "#NDEF#" give an empty
	''' string at once; other schemes give an empty string, and a relative path makes the Uri
	''' constructor throw, which is traced before an empty string is returned.
	''' </summary>
	Private Function GetTableImageUrlPath(ByVal aPath As String, ByVal aKey As String, ByVal aTable As String) As String

		If aPath = String.Empty Or aPath = "#NDEF#" Then Return String.Empty
           
           Dim uri As System.Uri
           Try
               uri = New System.Uri(aPath)
               If uri.Scheme = System.Uri.UriSchemeHttp Then
                   Return aPath
               End If
           Catch ex As Exception
               m_DtmServerContext.Tracer.ReportException(ex, MethodBase.GetCurrentMethod())
           End Try

		Return String.Empty
	End Function

	''' <summary>
	''' Maps direction and validation to an online transaction state. For example, a read with
	''' validation gives RTStateValidateUpload, and a write without validation gives
	''' RTStateDownloadParameters.
	''' </summary>
	Private Function GetTransactionStateFromOrder(ByVal aOrder As COrder) As CRTOnlineParameters.RTOnlineTransactionState
		Dim bWithValidate As Boolean = aOrder.ValidateType <> COrder.eValidateType.None
		If aOrder.IsRead Then
			If bWithValidate Then
				Return CRTOnlineParameters.RTOnlineTransactionState.RTStateValidateUpload
			End If
			Return CRTOnlineParameters.RTOnlineTransactionState.RTStateUploadParameters
		End If
		If bWithValidate Then
			Return CRTOnlineParameters.RTOnlineTransactionState.RTStateValidateDownload
		End If
		Return CRTOnlineParameters.RTOnlineTransactionState.RTStateDownloadParameters
	End Function

	''' <summary>
	''' Chooses the error text by the order. Validation wins over direction, so a failed validating
	''' download still reports the validation message. The text goes to the order's progress at 100
	''' percent and, only in MessageBox log mode, also into a warning box followed by the recovery
	''' hint.
	''' </summary>
	Private Sub ShowCommErrorMessage(ByVal aOrder As COrder)
		Dim bWithValidate As Boolean = aOrder.ValidateType <> COrder.eValidateType.None
		Dim strCommErrMsgKey As String = String.Empty
		If bWithValidate Then
			strCommErrMsgKey = "comm_err_at_device_validation"
		Else
			If aOrder.IsRead Then
				strCommErrMsgKey = "comm_err_at_param_upload"
			Else
				strCommErrMsgKey = "comm_err_at_param_download"
			End If
		End If
		Dim strCommErrMsgText As String
		strCommErrMsgText = m_DtmServerContext.GetRuntimeDictionaryMessage(strCommErrMsgKey)
           Dim wp As IWorkProgress = aOrder.Progress
           ' The order may carry no progress object, in which case only the message box path
           ' applies.
           If wp IsNot Nothing Then wp.SetMessage(100, strCommErrMsgText)
		With RtContext
               If .FDTContainer.LogErrorsMode = CRTFdtContainerInterface.RTLogErrorsMode.MessageBox Then
                   .DisplayMessage(strCommErrMsgText & System.Environment.NewLine & System.Environment.NewLine & .GetRuntimeDictionaryMessage("comm_recover_hint"), Nothing, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Warning, System.Windows.Forms.MessageBoxDefaultButton.Button1, Nothing, Nothing)
               End If
		End With
	End Sub

	''' <summary>
	''' Reads a common table from the cached model base under the same lock as the other model base
	''' readers. It returns Nothing when the model base is missing or closed, and an empty table
	''' when no common table has that name.
	''' </summary>
	Private Function GetDtmCommonTableEntries(ByVal aTableName As String) As Hashtable
		'same protection as in ExecuteTransGroup
		SyncLock ModelBaseCacheSyncObject
			Dim tModelbase As CModelBase = GetCachedModelBase()
			If tModelbase Is Nothing OrElse Not tModelbase.IsOpen Then
				Return Nothing
			End If
			Dim CommonTable As CTrovisTable = tModelbase.ModelDatabase.GetCommonTable(aTableName)

			If CommonTable IsNot Nothing Then
                   Dim dtmTable As New CDtmTable(CommonTable)
                   Try
                       ' The entries are built before the Finally block runs, so both table
                       ' wrappers are closed only after their content has been copied out.
                       Return dtmTable.GetEntries

                   Finally
                       dtmTable.Close()
                       CommonTable.Close()
                   End Try

               Else
                   Return New Hashtable
			End If

		End SyncLock
	End Function

	''' <summary>
	''' Builds the help menu from the active function documents. Keys are the indexes "0", "1", and
	''' so on; each value is a two-element string array indexed by eHelpFileEntry. No documents give
	''' an empty table.
	''' </summary>
	Private Function GetHelpMenuEntries() As Hashtable
           Dim htRes As New Hashtable
		'Help files from RTDictIniHelper ActiveFDTFunctionDocument
		Dim docTable() As CRTDtmFunctionInfo.CDocumentItem
           docTable = CRTDtmFunctions.GetActiveFunctionDocuments(RtContext)
		If docTable Is Nothing Then Return htRes

		Dim i As Integer
		For i = 0 To docTable.Length - 1
               ' A new array is made on each pass, so the entries never share one array.
               Dim arrFFI(1) As String
               arrFFI(CDtmStringTable.eHelpFileEntry.Label) = docTable(i).Label
               arrFFI(CDtmStringTable.eHelpFileEntry.File_Url) = docTable(i).FileOrUrl
			htRes.Add(i.ToString, arrFFI)
		Next
		Return htRes
	End Function

	''' <summary>
	''' Maps icon ids to icon names from the icon list named in the main table's ICONLIST item. It
	''' returns Nothing when the model base or the main table is unavailable, and an empty table
	''' when no list is named or the list cannot be opened.
	''' </summary>
	Private Function GetIconList() As Hashtable
		SyncLock ModelBaseCacheSyncObject
			Dim tModelbase As CModelBase = GetCachedModelBase()
			If tModelbase Is Nothing OrElse Not tModelbase.IsOpen Then
				Return Nothing
			End If
			Dim tMainTable As CMainDependTable = DtmMirror.MainDependTable
			If tMainTable Is Nothing Then
				Return Nothing
			End If

               'IconListname from Maintable
			Dim IconListName As String
			IconListName = tMainTable.GetItem("ICONLIST")

			Dim htIconList As New Hashtable
			Dim tIconList As New CTrovisIconTable

			If (IconListName <> String.Empty) AndAlso (tIconList.Open(tModelbase.ModelDatabase, IconListName)) Then
				Dim i As Integer
				Dim iconName As String
				For i = 0 To tIconList.RowCount - 1
					iconName = tIconList.GetName(i)
					htIconList.Add(tIconList.GetID(i), iconName)
				Next
				' The icon table is closed only when it was opened; a failed Open leaves nothing
				' to close.
				tIconList.Close()
			End If

               Return htIconList
		End SyncLock
	End Function

	''' <summary>
	''' All main table items as a hashtable, or an empty one when the mirror has no main table; no
	''' model base lock is taken here.
	''' </summary>
	Private Function GetMainTableEntries() As Hashtable

		Dim tMainTable As CMainDependTable = DtmMirror.MainDependTable

		If tMainTable Is Nothing Then
			Return New Hashtable
		End If

		Return tMainTable.GetAllItems(True)

	End Function

	''' <summary>
	''' Starts a full upload or download through the runtime's online parameters. A write, or a
	''' validation of type DownloadOfParameters, counts as a download, and the parameters phase
	''' marks the first pass.
	''' </summary>
	Private Function ExecuteOnlineParameters(ByVal aCommandList As CAsyncCommandList) As Boolean
		Dim bDownload As Boolean = (aCommandList.Order.IsWrite Or (aCommandList.Order.ValidateType = COrder.eValidateType.DownloadOfParameters))
		Dim bFirst As Boolean = (aCommandList.Phase = CCommunicationProgress.ePhase.parameters)
		' The command list is wrapped for the runtime. This server is passed as the listener and
		' the async list as extra data, so both come back in OnProcessProgress and
		' OnProcessFinished.
		Dim rtCmdList As IRTCommandList = New CDtmCommandList(aCommandList, CommunicationModule, DtmMirror, RtContext)
		Dim strInvokeId As String = String.Empty
		'Return private function call only as invokeId
		If Not aCommandList.IsPrivateFunc Then
			strInvokeId = aCommandList.ClientInvokeId
		End If
		SetGuiCommInProgress()
		If bDownload Then
			' On a refused request, control falls through to the NotProcessed completion and the
			' GUI reset; an accepted request is finished later in OnOnlineParametersFinished.
			If RtContext.OnlineParameters.DownloadRequest(strInvokeId, rtCmdList, bFirst, True, Me, aCommandList) Then
				Return True
			End If
		Else
			If RtContext.OnlineParameters.UploadRequest(strInvokeId, rtCmdList, bFirst, True, Me, aCommandList) Then
				Return True
			End If
		End If
		'Set DTM state back to connected
		ExecuteCompleted(aCommandList, CCommandList.eTransResult.NotProcessed)
		ResetGuiCommInProgress()
		Return False
	End Function

	Private Sub OnOnlineParametersFinished(ByVal aInvokeId As String, ByVal aAsyncCommandList As CAsyncCommandList)
		' Finishes that belong to another online-parameter group are ignored. For a matching one,
		' the evaluated result is committed, and the GUI busy state is reset in Finally even if
		' evaluation throws.
		If Not CRTContext.GuidStringsMatch(aInvokeId, RtContext.OnlineParameters.GroupId) Then Exit Sub
		Try
			Dim tr As CCommandList.eTransResult = m_DtmServerContext.DtmCommunicator.EvaluateTransactionResults(RtContext.OnlineParameters)
			ExecuteCompleted(aAsyncCommandList, tr)
		Finally
			ResetGuiCommInProgress()
		End Try
	End Sub

	''' <summary>
	''' Handles the end of a full up- or download. A failed validating order marks the communicator
	''' as disturbed. The handler then takes one of two branches, depending on whether the progress
	''' and the online parameters both report an error.
	''' </summary>
	Private Sub OnOrderDoneOnlineParameters(ByVal aOrder As COrder)
		Dim bWithValidate As Boolean = aOrder.ValidateType <> COrder.eValidateType.None
		Dim bDone As Boolean = aOrder.IsSucceeded()
		Dim tProgress As CCommunicationProgress = CCommunicationProgress.TryCast(aOrder.Progress)
		'only set disturbed for upload/download and Devicevalidation [FS 152115]
		If bWithValidate And Not bDone Then
			m_DtmServerContext.DtmCommunicator.SetDisturbed(True)
		End If

		' Error branch: the message is shown, all GUIs get a log event, and the finish is reported
		' at once with bDone forced False.
		If (tProgress.State = CCommunicationProgress.eState.FinishedWithError) AndAlso (RtContext.OnlineParameters.OnlineTransactionState = CRTOnlineParameters.RTOnlineTransactionState.RTStateError) Then
			bDone = False
			ShowCommErrorMessage(aOrder)
			'Force update of all Trovis Guis to display cancelled comModules (Trendview, Supervision Module)
			GUIEvent(IGUIObserver.GuiManEventType.GuiManEventLogModification)
			GuiProcessFinished(tProgress, bDone AndAlso Not bWithValidate, aOrder.IsPrivateFunc)
		Else
			' Normal branch: a failure that was not canceled still shows the error message.
			If Not bDone AndAlso Not aOrder.IsAnyCanceled Then
				ShowCommErrorMessage(aOrder)
			End If
			With RtContext.DtmInterface.InQueue
				' EndProcess is queued with True only for a failed validation, and always with
				' False without validation; a successful validation queues nothing here.
				If bWithValidate Then
					If Not bDone Then
						'Report StopProcess because an error occured and the progressDialog is not stopped otherwise
						.AsyncInvoke(RtContext.OnlineParameters, "EndProcess", True)
					End If
				Else
					.AsyncInvoke(RtContext.OnlineParameters, "EndProcess", False)
				End If
                   ' The finish report is queued through the input queue by method name rather
                   ' than called directly; all parameters count as loaded only on success without
                   ' validation.
                   .AsyncInvoke(Me, GetNonPublicInstanceMethod("GuiProcessFinished"), tProgress, bDone AndAlso Not bWithValidate, aOrder.IsPrivateFunc)
			End With
		End If

	End Sub

	''' <summary>
	''' Runs a partial command list through a transaction group kept per server invoke id. The GUI
	''' busy state set here is cleared in OnTransGroupFinished on success, or at the end of this
	''' method on failure.
	''' </summary>
	Private Function ExecuteTransGroup(ByVal aCommandList As CAsyncCommandList) As Boolean
		Dim bResult As Boolean = False
		'Tell the customer a device needs an amout of time to process/receive all the requested data.
		SetGuiCommInProgress()
		Try
			Dim strInvokeId As String = aCommandList.ServerInvokeId
			Dim bIsOnlineFct As Boolean = aCommandList.Order.CurrentAction = CCallContext.eAction.OnLineFunctionStart
			'Audittrail commandlist
			Dim rtCmdList As IRTCommandList = New CDtmCommandList(aCommandList, m_ComModule, DtmMirror, RtContext)
			'Cast from CommandList to ClientCommandList if private function executed from Paramgrid.
			Dim crt As CClientTransaction = Nothing
			' A client transaction started through TriggerReadWrite or ReadDeviceStatus is found
			' by its client id, and the server id is recorded on it.
			If (m_ClientTransactions.ContainsKey(aCommandList.ClientInvokeId)) Then
				crt = CType(m_ClientTransactions(aCommandList.ClientInvokeId), CClientTransaction)
				crt.ServerInvokeId = strInvokeId
			End If

			'Audit trail only at upload
			Dim strAuditTrailText As String = String.Empty
			' Audit trail text is set only for an online function start. The client's own text
			' wins; otherwise a dictionary text is used, chosen by whether a private function or
			' the GUI wrote the values.
			If bIsOnlineFct Then
				If Not crt Is Nothing Then
					strAuditTrailText = crt.AuditTrailText
				Else
					If aCommandList.IsPrivateFunc Then
                           strAuditTrailText = DtmMirror.GetDictonaryText("audittrail_write_private_func")
					Else
                           strAuditTrailText = DtmMirror.GetDictonaryText("audittrail_write_from_GUI_to_device")
					End If

				End If


			End If

               'Get a transaction group if available for the Process id (TaskId) or create a new one.
			Dim tg As CRTTransactionGroup
			' Reusing the group drops its old requests first, so a rerun under the same id does
			' not repeat stale commands.
			If m_TransGroups.Contains(strInvokeId) Then
				tg = CType(m_TransGroups(strInvokeId), CRTTransactionGroup)
				tg.RemoveRequests()
			Else
				tg = New CRTTransactionGroup(RtContext)
				m_TransGroups.Add(strInvokeId, tg)
			End If

               'The task is being processed. Therefore we reconnect the group to the new process.
               'and give him the commands to process.
               'These command list references us back by using the ProgressRef() and TrasRef() methods.
			tg.AssignGroupId(strInvokeId)

               'switch off visualization while private-func execution.
               Dim trgr As CRTTransactionGroup.RTTransactionGroupStatus

               ' Each step below runs only if the previous one returned RTGroupOk, so the first
               ' failing status is carried through to the result.
               trgr = tg.OpenConnection()

			'Pass command list to FDT container.
               If trgr = CRTTransactionGroup.RTTransactionGroupStatus.RTGroupOk Then
                   trgr = tg.AddRequests(rtCmdList)
               End If
               If trgr = CRTTransactionGroup.RTTransactionGroupStatus.RTGroupOk Then
                   'NOSUBSERVER private function handling
                   'Update GUI only when it´s not a private function call
                   trgr = tg.ExecuteRequests(Me, aCommandList, True, True, (Not Me.IsSubServer Or bIsOnlineFct), False, strAuditTrailText)
               End If

               If trgr = CRTTransactionGroup.RTTransactionGroupStatus.RTGroupOk Then
                   bResult = True
               End If

		Catch ex As Exception
			m_DtmServerContext.Tracer.ReportException(ex, MethodBase.GetCurrentMethod())
		End Try
		' Any status other than RTGroupOk, or an exception, ends here: the list is completed as
		' NotProcessed and the busy state set at the start is reset.
		If Not bResult Then
           'Set DTM state back to connected, when an error occured.
           ExecuteCompleted(aCommandList, CCommandList.eTransResult.NotProcessed)
			'remove Busy cursor
			'Tell the customer a device needs an amout of time to process/receive all the requested data.
			ResetGuiCommInProgress()
		End If
		Return bResult
	End Function

	''' <summary>
	''' Finishes for ids without a registered group are ignored. Otherwise the group is removed
	''' before its end is told, so a new run under the same id gets a group of its own; it is
	''' cleared and the GUI reset in Finally, even if evaluation throws. A message is shown only
	''' for FailedMaxRetryCount.
	''' </summary>
	Private Sub OnTransGroupFinished(ByVal aInvokeId As String, ByVal aAsyncCommandList As CAsyncCommandList)
		If Not m_TransGroups.Contains(aInvokeId) Then Exit Sub

		Dim tg As CRTTransactionGroup = CType(m_TransGroups(aInvokeId), CRTTransactionGroup)
		m_TransGroups.Remove(aInvokeId)

		Try
			'Check result of transactionGroup
			Dim tr As CCommandList.eTransResult = m_DtmServerContext.DtmCommunicator.EvaluateTransactionResults(tg)
			If tr = CCommandList.eTransResult.FailedMaxRetryCount Then
				ShowCommErrorMessage(aAsyncCommandList.Order)
			End If

			m_DtmServerContext.Tracer.ReportMessage( _
				String.Format("Communication task with {0} commands is processed and will be commited to data model.", aAsyncCommandList.Count), ITracer.RTSeverity.Normal)
			ExecuteCompleted(aAsyncCommandList, tr)
		Finally
			tg.Clear()
			ResetGuiCommInProgress()
		End Try

	End Sub


       ''' <summary>
       ''' Looks up a private instance method by name for queued calls through the input queue.
       ''' GetMethod returns Nothing for an unknown name, so renaming GuiProcessFinished,
       ''' CloseConnection or CheckGuiFunctionCountAndSelectSubNode means changing these strings
       ''' too.
       ''' </summary>
       Private Function GetNonPublicInstanceMethod(ByVal aMethodName As String) As MethodBase
           Return GetType(CDtmServer).GetMethod(aMethodName, BindingFlags.Instance Or BindingFlags.NonPublic)
       End Function

	''' <summary>
	''' Handles the end of a partial list's order. A failed validation marks the communicator as
	''' disturbed, and the finish is reported at once; all parameters count as loaded only when the
	''' order succeeded and had no validation.
	''' </summary>
	Private Sub OnOrderDoneTransGroup(ByVal aOrder As COrder)
		Dim bWithValidate As Boolean = aOrder.ValidateType <> COrder.eValidateType.None
		Dim bFailed As Boolean = Not (aOrder.IsSucceeded())
		Dim tProgress As CCommunicationProgress = CCommunicationProgress.TryCast(aOrder.Progress)
		'only set disturbed for upload/download [FS 152115]
		If bWithValidate And bFailed Then
			m_DtmServerContext.DtmCommunicator.SetDisturbed(True)
		End If

		GuiProcessFinished(tProgress, Not (bFailed Or bWithValidate), aOrder.IsPrivateFunc)
	End Sub

	''' <summary>
	''' Runtime context held by the server context; sub-servers reach it through their own copied
	''' context.
	''' </summary>
	Protected ReadOnly Property RtContext() As CRTContext
		Get
			Return m_DtmServerContext.RTContext
		End Get
	End Property

       ''' <summary>
       ''' Commits a finished command list. Commands without a category get status 101 with its
       ''' dictionary text. The result is True only if the base commit succeeded, aResult is
       ''' Succeeded and the order's CommunicationStatus is 0. For example, Succeeded with status 5
       ''' gives False. A successful commit that changed values marks the data as not saved.
       ''' </summary>
       Protected Overrides Function ExecuteCompleted(ByVal aAsyncCommandList As CAsyncCommandList, ByVal aResult As CCommandList.eTransResult) As Boolean
           If aAsyncCommandList Is Nothing Then
               Return False
           End If

           'Some commands can´t be assigned to an category 
           Dim strUnassignedStatusText As String = DtmMirror.GetDictonaryText(CCommErrorTable.GetCommErrorKey(101))
           aAsyncCommandList.SetUnassignedStatus(New CCommErrorCommandStatus(101, strUnassignedStatusText))

           Dim Order As COrder = aAsyncCommandList.Order

           'Check if the communication was successful
           Dim bResult As Boolean = MyBase.ExecuteCompleted(aAsyncCommandList, aResult)
           'If the communication was successful check the status of the last command with the
           'status category correct with an error code = 0
           bResult = bResult AndAlso aResult = CCommandList.eTransResult.Succeeded AndAlso Order.ErrorCode.CommunicationStatus = 0

           If bResult AndAlso aAsyncCommandList.Changed > 0 Then
               m_DtmServerContext.DtmDataState.DataPersistState = IRTPersist.RTDataPersistState.NotSaved
           End If

           Return bResult
       End Function

	'*** start of CTransServer
	'*** start of CTransServer Communicator delegators
	Protected Overrides Function OpenConnection() As Boolean
		' A failed connection shows a warning to the user before returning False.
		If m_DtmServerContext.DtmCommunicator.OpenConnection() Then
			Return True
		End If
		m_DtmServerContext.DisplayMessage(m_DtmServerContext.GetRuntimeDictionaryMessage("cannot_con_to_dev"), Nothing, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Warning, System.Windows.Forms.MessageBoxDefaultButton.Button1, Nothing, Nothing)
		Return False
	End Function

	Protected Overrides Sub CloseConnection()
		m_DtmServerContext.DtmCommunicator.CloseConnection()
	End Sub

	''' <summary>
	''' Entry point from the base class for reads. Complete lists go to the online-parameter path
	''' and partial lists to a transaction group; exceptions are traced and give False.
	''' </summary>
	Protected Overrides Function ReadCommandList(ByVal aCommandList As CAsyncCommandList) As Boolean
		Dim bResult As Boolean

		m_DtmServerContext.Tracer.EnterMethod(MethodBase.GetCurrentMethod, aCommandList)
		'Read/Update/WriteToDevice Method are handling asynchronously one command list. 
		'Each command is handled succesively.
		m_DtmServerContext.Tracer.ReportMessage( _
				String.Format("Communication task for read of {0} commands is received and will be processed.", aCommandList.Count), ITracer.RTSeverity.Normal)
		bResult = False
		Try
			If aCommandList.IsComplete Then
                   bResult = ExecuteOnlineParameters(aCommandList)
               Else
                   bResult = ExecuteTransGroup(aCommandList)
			End If
		Catch ex As Exception
			m_DtmServerContext.Tracer.ReportException(ex)
		Finally
			m_DtmServerContext.Tracer.LeaveMethod(bResult)
		End Try
		Return bResult
	End Function
	''' <summary>
	''' Same routing as ReadCommandList; for complete lists, ExecuteOnlineParameters derives the
	''' direction from the order itself.
	''' </summary>
	Protected Overrides Function WriteCommandList(ByVal aCommandList As CAsyncCommandList) As Boolean
		Dim bResult As Boolean

		m_DtmServerContext.Tracer.EnterMethod(MethodBase.GetCurrentMethod, aCommandList)
		'Read/Update/WriteToDevice Method are handling asynchronously one command list. 
		'Each command is handled succesively.
		m_DtmServerContext.Tracer.ReportMessage( _
				String.Format("Communication task for write of {0} commands is received and will be processed.", aCommandList.Count), ITracer.RTSeverity.Normal)
		bResult = False
		Try
               If aCommandList.IsComplete Then
                   bResult = ExecuteOnlineParameters(aCommandList)
               Else
                   bResult = ExecuteTransGroup(aCommandList)
			End If
		Catch ex As Exception
			m_DtmServerContext.Tracer.ReportException(ex)
		Finally
			m_DtmServerContext.Tracer.LeaveMethod(bResult)
		End Try
		Return bResult
	End Function

	''' <summary>
	''' Cancels on the path the list was started on. Complete lists are canceled through the online
	''' parameters, with an empty id for private functions, which matches the id
	''' ExecuteOnlineParameters used. Partial lists need a registered group; without one, the result
	''' is False.
	''' </summary>
	Protected Overrides Function CancelExecutingCommandList(ByVal aCommandList As CAsyncCommandList) As Boolean
		Dim strInvokeId As String = aCommandList.ServerInvokeId
		If aCommandList.IsComplete Then
               If aCommandList.IsPrivateFunc Then
                   strInvokeId = String.Empty
               End If

			RtContext.OnlineParameters.CancelUpDownload(strInvokeId)

		Else
			If Not m_TransGroups.Contains(strInvokeId) Then Return False 'No Tansactiongroup for this process
			Dim tg As CRTTransactionGroup = CType(m_TransGroups(strInvokeId), CRTTransactionGroup)
			tg.CancelRequests()
		End If

		Return True
	End Function

	'*** starts CTrans Server
	Protected Overrides Function VerifyModel() As Boolean
		' Verification is skipped entirely when the runtime context asks for it.
		If RtContext.SuppressModelVerify Then
			Return True
           End If
		' check if dtm is licensed to run on this system
           If VerifyModel(GetType(CDtMInterface), RtContext.XmlHelpers.AppPath, RtContext.XmlHelpers.XMLFormPath) Then
			Return True
           End If
		' A failed signature check is logged with the text from all dictionaries, and the model is
		' rejected.
		RtContext.LogErrorMessage(GetAllDictonaryText("Lic.SignaturInvalidDTMFailed"))
		Return False
	End Function

	Protected Overrides Function CreateModelBase() As CProcessModelBase
           ' The model base is built for the current language, which is why SetLanguage resets the
           ' model base cache before switching.
           Return New CTrovisModelBase(m_RootPath, m_RelDataModelPath, m_VersionDesc, m_CurrentLanguage, EventLog, CType(RtContext.DataModel, CDtmDataModel).ProtocolFactory.GetDatabaseCreators)
	End Function
	Protected Overrides Function CreateMirror() As CProcessMirror
		' The mirror is created over this server, so DtmMirror casts MyBase.Mirror to CDtmMirror.
		Return New CDtmMirror(Me)
	End Function

	'*** start of CDtmServer
	Protected Overrides Function CloneSubServer() As CProcessTransServer
		' Sub-servers are clones made through the protected copy constructor.
		Return New CDtmServer(Me)
	End Function

       '*** start of CDeviceProvider
       'Device provider interface
       Protected Overrides Function IDeviceProvider_OnDoTransaction(ByVal aProgress As CCommunicationProgress) As Boolean
           ' Cyclic transactions bypass connection handling and report success; others open the
           ' connection, and close it again if the base transaction fails.
           If aProgress.IsCyclic Then Return True
           If Not OpenConnection() Then Return False
           If Not MyBase.IDeviceProvider_OnDoTransaction(aProgress) Then
               CloseConnection()
               Return False
           End If
           Return True
       End Function

	''' <summary>
	''' A client transaction is removed here and its client notified. bOk is False for a transfer
	''' that finished with an error and for a cancel during the parameters phase.
	''' </summary>
	Protected Overrides Function IDeviceProvider_OnTransactionDone(ByVal aProgress As CCommunicationProgress) As Boolean
		' The base runs first. Closing the connection is always queued, even when no client
		' transaction matches. The bOk flag is True for a transfer canceled in a later phase and
		' False for one canceled during the parameters phase.
		Dim bResult As Boolean = MyBase.IDeviceProvider_OnTransactionDone(aProgress)
		With RtContext.DtmInterface.InQueue
			If m_ClientTransactions.ContainsKey(aProgress.InvokeId) Then
                   Dim bOk As Boolean = Not (aProgress.State = CCommunicationProgress.eState.FinishedWithError OrElse (aProgress.State = CCommunicationProgress.eState.Canceled AndAlso aProgress.Phase = CCommunicationProgress.ePhase.parameters))
                   Dim crt As CClientTransaction = CType(m_ClientTransactions(aProgress.InvokeId), CClientTransaction)
                   m_ClientTransactions.Remove(aProgress.InvokeId)
                   .AsyncInvoke(crt.Client, "OnProcessFinished", aProgress.InvokeId, bOk)
               End If
               .AsyncInvoke(Me, GetNonPublicInstanceMethod("CloseConnection"))
		End With
		Return bResult
	End Function

	Protected Overrides Sub IDeviceProvider_OnOrderDone(ByVal aOrder As COrder)
           ' Complete orders belong to the online-parameter path; all others came from a
           ' transaction group.
           If aOrder.IsComplete Then
               OnOrderDoneOnlineParameters(aOrder)
           Else
               OnOrderDoneTransGroup(aOrder)
           End If
       End Sub

	''' <summary>
	''' Applies the user level from the container's user information and the
	''' Model.SuppressValidation setting to this mirror and to each sub-server's mirror, and always
	''' returns True.
	''' </summary>
	Public Function SetConfig(ByVal aConfigFile As CDtmConfigFile) As Boolean
		Dim DtmMirr As CDtmMirror = DtmMirror
		DtmMirr.SetUserLevelFromUserRole(CDtmMirror.FDTUserRoleToGUIUserRole(RtContext.UserInformation))
           DtmMirr.SuppressValidation = CBool(aConfigFile.GetConfigValue("Model.SuppressValidation", False))
           Dim aServers As CProcessTransServer() = Me.GetSubServers
           Dim i As Integer
           Dim serv As CDtmServer

           For i = 0 To aServers.Length - 1
               serv = CType(aServers(i), CDtmServer)
               DtmMirr = serv.DtmMirror
               DtmMirr.SetUserLevelFromUserRole(CDtmMirror.FDTUserRoleToGUIUserRole(RtContext.UserInformation))
               DtmMirr.SuppressValidation = CBool(aConfigFile.GetConfigValue("Model.SuppressValidation", False))
           Next

		Return True
	End Function

	''' <summary>
	''' Loads the mirror from the property bag and marks the instance data set as loaded; without a
	''' mirror, nothing changes.
	''' </summary>
	Public Sub ReadFromPropBag(ByVal aPropBag As CRTPropertyBag)
		Dim DtmMirr As CDtmMirror = DtmMirror
		If DtmMirr Is Nothing Then
			Exit Sub
		End If
		DtmMirr.ReadFromPropBag(aPropBag)
		InstanceDataSetLoaded = True
	End Sub

	''' <summary>
	''' Saves the mirror to the property bag and then clears the loaded-from-device flag, so later
	''' loads use the stored values.
	''' </summary>
	Public Sub WriteToPropBag(ByVal aPropBag As CRTPropertyBag)
		Dim DtmMirr As CDtmMirror = DtmMirror
		If DtmMirr Is Nothing Then
			Exit Sub
		End If
		DtmMirr.WriteToPropBag(aPropBag)
		'Remove loading of values from device. Because databinding loaded values into parametermirror
		'and the lockstate would be overwritten. if device values were loaded use ram values.
		ParameterLoadedFromDevice = False
		InstanceDataSetLoaded = True
	End Sub
	''' <summary>
	''' Sub-servers created after this call copy the observer set here.
	''' </summary>
	Public Sub SetGUIObserver(ByVal aGUIObserver As CDtmGUIObserver)
		m_GuiObserver = aGUIObserver
	End Sub

       ''' <summary>
       ''' Switching to the current LCID is a no-op. Otherwise the model base cache is cleared and
       ''' the new id stored before the base switch, so the next cached model base is built for the
       ''' new language; the id stays stored even if the base switch fails.
       ''' </summary>
       Public Overrides Function SetLanguage(ByVal anLCID As Integer) As Boolean
		If anLCID = m_CurrentLanguage Then
			Return True
		End If
		ResetModelBaseCache()
		m_CurrentLanguage = anLCID
		If Not MyBase.SetLanguage(anLCID) Then
			Return False
           End If
		Return True
	End Function

	Public ReadOnly Property CurrentLanguageId() As Integer
		Get
			Return m_CurrentLanguage
		End Get
	End Property

	Public ReadOnly Property CurrentVersion() As CVersionDesc
		Get
			Return m_VersionDesc
		End Get
	End Property

	''' <summary>
	''' Looks up each key in the main table and returns key/value pairs; without a main table, the
	''' result is empty. A key passed twice makes Hashtable.Add throw.
	''' </summary>
	Public Function GetMainTableValuesByKeys(ByVal ParamArray astrKeys() As String) As Hashtable
           Dim htTableValues As New Hashtable

		'get table
		Dim mainTable As CMainDependTable = DtmMirror.MainDependTable
		If mainTable Is Nothing Then Return htTableValues

		Dim key As String
           Dim tableValue As String
           For Each key In astrKeys
               'get value for key
               tableValue = mainTable.GetItem(key)
               'Add it to hashtable
               htTableValues.Add(key, tableValue)
           Next key
           Return htTableValues
	End Function

	''' <summary>
	''' Builds a dictionary for the given LCID, converted to its three-letter ISO name. It returns
	''' Nothing when the model base is missing or closed.
	''' </summary>
	Public Function GetSpecificDictionary(ByVal anLCID As Integer) As CLanguageTable
		SyncLock ModelBaseCacheSyncObject
			Dim tModelbase As CModelBase = GetCachedModelBase()
			If tModelbase Is Nothing OrElse Not tModelbase.IsOpen Then
				Return Nothing
			End If
               Dim tModelDatabase As CTrovisModelDatabase = tModelbase.ModelDatabase
               Return tModelDatabase.CreateSpecificDictionary(CDictionaryDesc.LCIDToThreeLetterISO(anLCID))
		End SyncLock

	End Function

	''' <summary>
	''' Text that is a text reference is resolved from the given dictionary; any other text is
	''' returned unchanged.
	''' </summary>
	Public Function TryAllTranslate(ByVal aStr As String, ByVal aSpecificDictionary As CLanguageTable) As String

           Dim strKey As String = String.Empty

           If CTrovisLanguageTable.IsTextRef(aStr, strKey) Then
               'Resolve multitext keys
               Return CMirror.GetAllDictonaryText(aSpecificDictionary, strKey)
           End If

           Return aStr
	End Function

	''' <summary>
	''' Same as the overload above, but resolved through this server's own dictionaries.
	''' </summary>
	Public Function TryAllTranslate(ByVal aStr As String) As String
           Dim strKey As String = String.Empty

           If CTrovisLanguageTable.IsTextRef(aStr, strKey) Then
               Return GetAllDictonaryText(strKey)
           End If

           Return aStr
	End Function

	''' <summary>
	''' Returns an open table of the model database, or Nothing when the model base is unavailable
	''' or the table cannot be opened; the caller receives it open.
	''' </summary>
	Public Function GetDtmTable(ByVal aTableName As String) As CDtmTable
		SyncLock ModelBaseCacheSyncObject
			Dim tModelbase As CModelBase = GetCachedModelBase()
			If tModelbase Is Nothing OrElse Not tModelbase.IsOpen Then
				Return Nothing
			End If

			Dim ldmTable As CDtmTable = New CDtmTable
			If ldmTable.TryOpen(tModelbase.ModelDatabase, aTableName) Then
				Return ldmTable
			End If

			Return Nothing
		End SyncLock
	End Function

	''' <summary>
	''' Reads one column of the version table into strResult. It returns an empty string when the
	''' model base or the version table is unavailable.
	''' </summary>
	Public Function GetVersionEntry(ByVal astrColumn As String) As String
		SyncLock ModelBaseCacheSyncObject

			Dim tModelbase As CModelBase = GetCachedModelBase()
			If tModelbase Is Nothing OrElse Not tModelbase.IsOpen Then
                   Return String.Empty
               End If

			Dim strResult As String = String.Empty
			Dim tModelDatabase As CTrovisModelDatabase = tModelbase.ModelDatabase
               Dim veTable As CTrovisVersionTable = tModelDatabase.Database.GetThisVersionTable

               If veTable Is Nothing Then Return String.Empty
               veTable.GetVersionString(astrColumn, strResult)
			Return strResult

		End SyncLock
	End Function

       ''' <summary>
       ''' The configured FDT.AutoSaveRequest value is a bit mask ANDed with the requester's bit.
       ''' For example, a config of 4 and a request of UpDownLoad (4) give 4, so the save goes
       ''' ahead, while a config of 0 gives None and returns False. The value is read through the
       ''' mirror's environment, a CDtmAppEnvironment.
       ''' </summary>
       Public Function DoSaveRequest(ByVal aRequestedBy As AutoSaveRequestLevels) As Boolean
           Dim dtmConfig As CDtmAppEnvironment = CType(DtmMirror.Environment, CDtmAppEnvironment)
           If dtmConfig IsNot Nothing Then
               Dim eAutoSaveRequest As AutoSaveRequestLevels = CInt(dtmConfig.GetConfigValue("FDT.AutoSaveRequest", AutoSaveRequestLevels.None))


               If (eAutoSaveRequest And aRequestedBy) = AutoSaveRequestLevels.None Then
                   Return False
               End If
           End If

           Select Case aRequestedBy
               Case AutoSaveRequestLevels.None
                   Return False
               Case Else
                   Return DoSaveRequest()
           End Select

       End Function

       ''' <summary>
       ''' Sub-servers never ask the container to save; only the main server passes its system tag
       ''' on.
       ''' </summary>
       Public Function DoSaveRequest() As Boolean
           If IsSubServer Then Return False
           Return RtContext.FDTContainer.SaveRequest(RtContext.SystemTag)
       End Function

	''' <summary>
	''' Writes to the shared data state and raises a state modification event only when the value
	''' actually changes.
	''' </summary>
	Public WriteOnly Property ParameterLoadedFromDevice() As Boolean
		Set(ByVal bValue As Boolean)
			If m_DtmServerContext.DtmDataState.LoadedfromDevice = bValue Then
				Exit Property
			End If
			m_DtmServerContext.DtmDataState.LoadedfromDevice = bValue
			GUIEvent(IGUIObserver.GuiManEventType.GuiManEventStateModification)
		End Set
	End Property

	''' <summary>
	''' Like ParameterLoadedFromDevice, but it raises a client data set change and only on an actual
	''' change.
	''' </summary>
	Public WriteOnly Property InstanceDataSetLoaded() As Boolean
		Set(ByVal bValue As Boolean)
			If m_DtmServerContext.DtmDataState.InstanceDataSetLoaded = bValue Then
				Exit Property
			End If
			m_DtmServerContext.DtmDataState.InstanceDataSetLoaded = bValue
			GUIEvent(IGUIObserver.GuiManEventType.GuiManEventClientDataSetChanged)
		End Set
	End Property

	''' <summary>
	''' Returns Nothing until a mirror exists.
	''' </summary>
	Public Function GetRootNode() As IGUINavigationNode Implements IGUIDataServer.GetRootNode
           Dim DtmMirr As CDtmMirror = DtmMirror
		If DtmMirr Is Nothing Then Return Nothing
		Return CType(DtmMirr.GetRootGroup, CDtmGroup)
	End Function

	''' <summary>
	''' Looks up a navigation group by id through the mirror; returns Nothing without a mirror.
	''' </summary>
	Public Function GetNode(ByVal aNodeId As String) As IGUINavigationNode Implements IGUIDataServer.GetNode
           Dim DtmMirr As CDtmMirror = DtmMirror
		If DtmMirr Is Nothing Then Return Nothing
		Return DtmMirr.GetGroup(aNodeId)
       End Function

	''' <summary>
	''' Must run before any transaction. It clears the cached model base, sets the device version
	''' for CreateModelBase, and creates empty group and client tables before the base startup.
	''' </summary>
	Public Function Startup(ByVal aDtmInit As CRTDtmInit) As Boolean
		ResetModelBaseCache()
		m_VersionDesc = New CVersionDesc(aDtmInit.DeviceVersion, aDtmInit.ManufacturerId, aDtmInit.DeviceTypeId, aDtmInit.SubDeviceType)
		m_TransGroups = New Hashtable
		m_ClientTransactions = New Hashtable
		Return MyBase.Startup()
       End Function

	''' <summary>
	''' Parameters are selected under the "_PARAMETER" name.
	''' </summary>
	Public Function GetParameters() As ArrayList
		Return DtmMirror.GetParameters("_PARAMETER")
	End Function

	Public Function GetParameter(ByVal aName As String) As CDtmParameter
		Return CType(DtmMirror.GetParameter(aName), CDtmParameter)
	End Function

	Public Function IsReferencedMainParameter(ByVal aName As String) As Boolean
		Return DtmMirror.IsReferencedMainParameter(aName)
	End Function

       ''' <summary>
       ''' Cancels through the mirror by invoke id; this is separate from CancelUpDownload, which
       ''' goes through the online parameters.
       ''' </summary>
       Public Function CancelReadWrite(ByVal aInvokeId As String) As Boolean

           Return DtmMirror.CancelTransaction(aInvokeId)
       End Function

       ''' <summary>
       ''' Rejects an invoke id that is already in use. The client transaction is registered before
       ''' diagnosis starts, so ExecuteTransGroup and OnProcessProgress find it by client id. A
       ''' failed start removes it again.
       ''' </summary>
       Public Function ReadDeviceStatus(ByVal aInvokeId As String, ByVal listener As IRTProgress) As Boolean
           If m_ClientTransactions.ContainsKey(aInvokeId) Then
               'aInvokeId is already in use
               Return False
           End If
           Dim crt As CClientTransaction = New CClientTransaction(aInvokeId, listener)
           m_ClientTransactions.Add(aInvokeId, crt)

           'Synchronizing and Reading Online-States in devices
           Dim bOk As Boolean = CType(Me.Mirror, CMirror).DoOnlineDiagnosis(aInvokeId)
           If Not bOk Then
               m_ClientTransactions.Remove(aInvokeId)
           End If

           Return bOk
       End Function

       ''' <summary>
       ''' Same id handling as ReadDeviceStatus. The audit trail text stored here is used by
       ''' ExecuteTransGroup for online function starts. The names are turned into a process tag
       ''' list and read or written by abWrite.
       ''' </summary>
       Public Function TriggerReadWrite(ByVal aInvokeId As String, ByVal aParameters() As String, ByVal abWrite As Boolean, ByVal aAuditTrailText As String, ByVal listener As IRTProgress) As Boolean

           If m_ClientTransactions.ContainsKey(aInvokeId) Then
               'aInvokeId is already in use
               Return False
           End If

           Dim crt As CClientTransaction = New CClientTransaction(aInvokeId, listener)
           crt.AuditTrailText = aAuditTrailText
           m_ClientTransactions.Add(aInvokeId, crt)

           'Convert parameter array to processTagList
           Dim ptl As CProcessTagList = DtmMirror.SelectParameters(New CProcessSelectFromNames(aParameters))

           Dim bOk As Boolean = False
           If abWrite Then
               bOk = DtmMirror.WriteParamList(aInvokeId, ptl)
           Else
               bOk = DtmMirror.ReadParamList(aInvokeId, ptl)
           End If

		If Not bOk Then
			m_ClientTransactions.Remove(aInvokeId)
		End If

		Return bOk
	End Function

	''' <summary>
	''' Returns False, the function's default, when no observer is set.
	''' </summary>
	Public Overloads Function GUIEvent(ByVal aEvent As IGUIObserver.GuiManEventType, Optional ByVal aEventParameter As Object = Nothing) As Boolean
		If Not (Me.m_GuiObserver Is Nothing) Then
			Return Me.m_GuiObserver.GUIEvent(aEvent, aEventParameter)
		End If
	End Function

	''' <summary>
	''' Casts the base mirror, which CreateMirror always builds as a CDtmMirror.
	''' </summary>
	Public ReadOnly Property DtmMirror() As CDtmMirror
		Get
			Return CType(MyBase.Mirror, CDtmMirror)
		End Get
	End Property

	Public ReadOnly Property CommunicationModule() As CCommunicationModule
		Get
			Return m_ComModule
		End Get
	End Property

	Public ReadOnly Property DtmServerContext() As CDtmServerContext
		Get
			Return m_DtmServerContext
		End Get
	End Property

       ''' <summary>
       ''' Rebuilds the full path. When m_RelDataModelPath is already rooted, Path.Combine returns
       ''' it unchanged.
       ''' </summary>
       Public ReadOnly Property DataModelPath() As String
           Get
               Return System.IO.Path.Combine(m_RootPath, m_RelDataModelPath)
           End Get
       End Property
	'***start of IRTProgress
       'dtmserver.OnProcessProgress only takes two args from gui Server.OnProcessProgress (custom interface to differ from iRTProgress)
	Public Sub OnProcessProgress(ByVal aInvokeId As String, ByVal aPercent As Short, ByVal aExtraData As Object) Implements IRTProgress.OnProcessProgress
           ' The extra data must be the async command list passed with the request; a call without
           ' it is ignored.
           If aExtraData Is Nothing Then Exit Sub

           Dim aCmndLst As CAsyncCommandList = CType(aExtraData, CAsyncCommandList)
		aCmndLst.Progress = CInt(aPercent)

		Dim tProgress As CCommunicationProgress = CCommunicationProgress.TryCast(aCmndLst.Order.Progress)

		' When the order has its own progress, that overall value replaces the step percent sent
		' on to the client. GUI progress events are sent only for partial lists.
		If tProgress IsNot Nothing Then
               aPercent = CShort(tProgress.Progress)
			If Not aCmndLst.IsComplete Then
                   GuiProcessProgress(tProgress, aCmndLst.IsPrivateFunc)
			End If
		End If

		' The client sees its own client invoke id, not the server id the runtime reported.
		If m_ClientTransactions.ContainsKey(aCmndLst.ClientInvokeId) Then
			Dim crt As CClientTransaction = CType(m_ClientTransactions(aCmndLst.ClientInvokeId), CClientTransaction)
               crt.Client.OnProcessProgress(aCmndLst.ClientInvokeId, aPercent, Nothing)

           End If


       End Sub

	''' <summary>
	''' Finish callback from the runtime. The extra data decides whether the online-parameter or the
	''' transaction-group finish applies; exceptions are traced, not rethrown.
	''' </summary>
	Public Sub OnProcessFinished(ByVal aInvokeId As String, ByVal aExtraData As Object) Implements IRTProgress.OnProcessFinished
		m_DtmServerContext.Tracer.EnterMethod(MethodBase.GetCurrentMethod, aInvokeId, aExtraData)
		Try
			'Call returning from TransactionGroup
			Dim aCommandList As CAsyncCommandList = CType(aExtraData, CAsyncCommandList)
               If aCommandList.IsComplete Then
                   OnOnlineParametersFinished(aInvokeId, aCommandList)
               Else
                   OnTransGroupFinished(aInvokeId, aCommandList)
               End If
		Catch ex As Exception
			m_DtmServerContext.Tracer.ReportException(ex)
		Finally
			m_DtmServerContext.Tracer.LeaveMethod()
		End Try
	End Sub

	'***end of IRTProgress
	Public Function TriggerUpDownload(ByVal astrInvokeId As String, ByVal astrParameterPath As String, ByVal abDownload As Boolean) As Boolean
		' Starts a validated upload or download for the whole parameter set; a missing command
		' list gives False at once. The order is moved to submitted and then to waiting before the
		' request, and bWithValidate is passed as the first-pass flag. A refused request completes
		' the list as NotProcessed and resets the GUI.
		Dim rtCmdSubConfigList As IRTCommandList
           Dim asyncCommandList As CAsyncCommandList = Nothing


           'Get Download list
           If abDownload Then
               asyncCommandList = GetWriteValidatedCommandList(astrInvokeId, String.Empty, True)
           Else
               asyncCommandList = GetReadValidatedCommandList(astrInvokeId, String.Empty, True)
           End If

           If asyncCommandList Is Nothing Then
               Return False
           End If


           Dim bWithValidate As Boolean = asyncCommandList.Order.ValidateType <> COrder.eValidateType.None

		With asyncCommandList.Order
			'set the order into the progress path
			.SetSubmitted()
			.SetWaitProcessed()
			'Getting Upload/download list CCommandList from TrovisModulInstance at DataServer
		End With

		'Beginning Process at Device
		'Tell the customer a device needs an amout of time to process/receive all the requested data.
		SetGuiCommInProgress()
		rtCmdSubConfigList = New CDtmCommandList(asyncCommandList, CommunicationModule, DtmMirror, RtContext)

           If abDownload Then
               If RtContext.OnlineParameters.DownloadRequest(astrInvokeId, rtCmdSubConfigList, bWithValidate, True, Me, asyncCommandList) Then
                   Return True
               End If
           Else
               If RtContext.OnlineParameters.UploadRequest(astrInvokeId, rtCmdSubConfigList, bWithValidate, True, Me, asyncCommandList) Then
                   Return True
               End If
           End If
		'set DTM state back to connected
           ExecuteCompleted(asyncCommandList, CCommandList.eTransResult.NotProcessed)
		ResetGuiCommInProgress()
		Return False

	End Function

	''' <summary>
	''' Cancels an up- or download started under this invoke id through the online parameters.
	''' </summary>
	Public Function CancelUpDownload(ByVal astrInvokeId As String) As Boolean
		Return RtContext.OnlineParameters.CancelUpDownload(astrInvokeId)
	End Function

	'***end of CTransServer


	'***start of IGUIDataServer
	Private ReadOnly Property IGUIDataServer_IsRemote() As Boolean Implements IGUIDataServer.IsRemote
		Get
               ' This data server is always reported as local to the GUI.
               Return False
		End Get
	End Property

	''' <summary>
	''' An empty function name, or a function that is not online, reuses this server. Online
	''' functions get a new sub-server, and Nothing comes back when none could be started.
	''' </summary>
	Private Function IGUIDataServer_StartSubServer(ByVal astrFunction As String) As IGUIDataServer Implements IGUIDataServer.StartSubServer
		If astrFunction = String.Empty Then
               Return Me
           End If

           Dim fc As CDtmFunctionCall = New CDtmFunctionCall(RtContext, astrFunction)
		If Not fc.IsOnline Then
			Return Me
		End If

		Dim sid As Guid = StartSubServer(New CSelectConditionSet)
		If sid.Equals(Guid.Empty) Then
			Return Nothing
		End If

		'get the subserver object
		Return CType(GetSubServer(sid), CDtmServer)

	End Function

	''' <summary>
	''' The trigger for global updates is registered for every context; the bcEmu context ends there
	''' without registering at the observer.
	''' </summary>
	Private Function IGUIDataServer_RegisterGuiObserver(ByVal anContext As IGUIObserver.eControlingContext, ByVal aGuiObserver As IGUIObserver) As Boolean Implements IGUIDataServer.RegisterGuiObserver
           RegisterGlobalUpdate(anContext, New CDtmTrigger(aGuiObserver))
           If anContext = IGUIObserver.eControlingContext.bcEmu Then Return True
           Return m_GuiObserver.Register(aGuiObserver)
       End Function

	Private Function IGUIDataServer_DeregisterGuiObserver(ByVal anContext As IGUIObserver.eControlingContext, ByVal aGuiObserver As IGUIObserver) As Boolean Implements IGUIDataServer.DeregisterGuiObserver
           DeregisterGlobalUpdate(anContext, New CDtmTrigger(aGuiObserver))
           If anContext = IGUIObserver.eControlingContext.bcEmu Then Return True
           Return m_GuiObserver.Deregister(aGuiObserver)
       End Function

       Private ReadOnly Property IGUIDataServer_RegisteredGuiCount() As Integer Implements IGUIDataServer.RegisteredGuiCount
           Get
               Return m_GuiObserver.RegisteredGuiCount
           End Get
       End Property

	Private ReadOnly Property IGUIDataServer_Mirror() As IGUIMirror Implements IGUIDataServer.Mirror
		Get
               Return DtmMirror
		End Get
	End Property

       'implements text service
       Private Function IGUIDataServer_GetDictionaryTexts(ByVal astrDictionary As String, ByVal astrKeys() As String) As String() Implements IGUIDataServer.GetDictionaryTexts
           Return MyBase.GetDictionaryTexts(astrDictionary, astrKeys)
       End Function
       Private Function IGUIDataServer_GetLanguageText(ByVal astrKey As String) As String Implements IGUIDataServer.GetLanguageText
           Return MyBase.GetLanguageText(astrKey)
       End Function

	Private Function IGUIDataServer_GetTableEntries(ByVal astrTableName As String) As System.Collections.Hashtable Implements IGUIDataServer.GetTableEntries
           Return GetDtmCommonTableEntries(astrTableName)
	End Function

       Private Function IGUIDataServer_GetMainTableEntries() As System.Collections.Hashtable Implements IGUIDataServer.GetMainTableEntries
           Return GetMainTableEntries()
       End Function

	Private Function IGUIDataServer_GetHelpMenuEntries() As System.Collections.Hashtable Implements IGUIDataServer.GetHelpMenuEntries
           Return GetHelpMenuEntries()
	End Function

       ''' <summary>
       ''' Builds the application area from the icon list. Icons whose file cannot be found are left
       ''' out, and the invisible-parameter flag comes from GUI.ShowInvisibleParameter, defaulting
       ''' to False.
       ''' </summary>
       Private ReadOnly Property IGUIDataServer_ApplicationData() As IGUIApplicationArea Implements IGUIDataServer.ApplicationData
           Get
               Dim htGuiIconImages As Hashtable
               Dim strIconImagePath As String
               Dim strIconMapKey As String


               'Add Icon list to XML
               Dim IconList As New Hashtable
               htGuiIconImages = GetIconList()

               If Not (htGuiIconImages Is Nothing) Then
                   For Each strIconId As String In htGuiIconImages.Keys
                       strIconMapKey = CStr(htGuiIconImages(strIconId))
                       'Add the Iconsources to the DATAAREA
                       strIconImagePath = GetTableIconPath(strIconMapKey, strIconMapKey, "ICONLIST")
                       If strIconImagePath <> String.Empty Then
                           IconList.Add(strIconId, strIconImagePath)
                       End If
                   Next
               End If
               Dim bShowInvisibleParameter As Boolean = CBool(DtmMirror.Environment.GetConfigValue("GUI.ShowInvisibleParameter", False))

               Return New CGUIApplicationData(IconList, bShowInvisibleParameter)

           End Get
       End Property

       Private ReadOnly Property IGUIDataServer_IdentificationData() As IGUIIdentificationData Implements IGUIDataServer.IdentificationData
           Get
               Dim tableValues As Hashtable
               ' GetMainTableValuesByKeys adds every requested key, so the Contains checks below
               ' fail only when there is no main table and the result is empty.
               tableValues = GetMainTableValuesByKeys("COMPANY_IMAGE", "DEVICE_IMAGE", "COMPANY_IMAGE_URL", "DEVICE_IMAGE_URL", "ADDITIONAL_INFO_LINE")
               Dim companyImagePath As String = String.Empty
               Dim deviceImagePath As String = String.Empty
               Dim companyImageUrlPath As String = String.Empty
               Dim deviceImageUrlPath As String = String.Empty
               Dim strExtraInfoLine As String = String.Empty
               If tableValues IsNot Nothing Then
                   If tableValues.Contains("COMPANY_IMAGE") Then
                       companyImagePath = GetTableImagePath(CStr(tableValues("COMPANY_IMAGE")), "COMPANY_IMAGE", "Maintable")
                   End If
                   If tableValues.Contains("DEVICE_IMAGE") Then
                       deviceImagePath = GetTableImagePath(CStr(tableValues("DEVICE_IMAGE")), "DEVICE_IMAGE", "Maintable")
                   End If
                   If tableValues.Contains("COMPANY_IMAGE_URL") Then
                       companyImageUrlPath = GetTableImageUrlPath(CStr(tableValues("COMPANY_IMAGE_URL")), "COMPANY_IMAGE_URL", "Maintable")
                   End If
                   If tableValues.Contains("DEVICE_IMAGE_URL") Then
                       deviceImageUrlPath = GetTableImageUrlPath(CStr(tableValues("DEVICE_IMAGE_URL")), "DEVICE_IMAGE_URL", "Maintable")
                   End If
                   If tableValues.Contains("ADDITIONAL_INFO_LINE") Then
                       strExtraInfoLine = CStr(tableValues("ADDITIONAL_INFO_LINE"))
                   End If
               End If

               Return New CGUIIdentificationData(RtContext.DtmDeviceInfo.DeviceName, RtContext.DtmDeviceInfo.DeviceDescriptor, strExtraInfoLine, companyImagePath, deviceImagePath, companyImageUrlPath, deviceImageUrlPath)
           End Get
       End Property


       ' Check whether communicator has an online connection to a device
       Private Function IGUIDataServer_IsDeviceDataSource() As Boolean Implements IGUIDataServer.IsDeviceDataSource
           ' Relies on the enum order: every state from UploadParameterInProgress through
           ' InProgress, both included, counts as reading from the device.
           Dim DataSourceState As DataSourceStates = m_DtmServerContext.DtmDataState.DataSourceState
           Return (DataSourceState >= DataSourceStates.UploadParameterInProgress) AndAlso _
                  (DataSourceState <= DataSourceStates.InProgress)
       End Function

       Private ReadOnly Property IGUIDataServer_Communicator() As IGUICommunicator Implements IGUIDataServer.Communicator
           Get
               Return m_DtmServerContext.DtmCommunicator
           End Get
       End Property

       Private ReadOnly Property IGUIDataServer_DataState() As IGUIDataState Implements IGUIDataServer.DataState
           Get
               Return m_DtmServerContext.DtmDataState
           End Get
       End Property

       Private ReadOnly Property IGUIDataServer_DeviceState() As Integer Implements IGUIDataServer.DeviceState
           Get
               Return DtmMirror.GetDeviceDiagnosisState
           End Get
       End Property

	Private Function IGUIDataServer_GetFunctionCall(ByVal astrFunctionCall As String) As IGUIFunctionCall Implements IGUIDataServer.GetFunctionCall
           Return New CDtmFunctionCall(RtContext, astrFunctionCall)
       End Function

       ''' <summary>
       ''' A failure in OnTerminateGUI is traced, but the container is still told that the
       ''' application closed, and True is always returned.
       ''' </summary>
       Private Function IGUIDataServer_OnTerminateGUI(ByVal abIsDeviceDataSource As Boolean, ByVal astrInvokeId As String) As Boolean Implements IGUIDataServer.OnTerminateGUI
           Try
               OnTerminateGUI()
           Catch ex As Exception
               m_DtmServerContext.Tracer.ReportException(ex, MethodBase.GetCurrentMethod())
           End Try
           'remove application from container
           RtContext.FDTContainer.OnApplicationClosed(astrInvokeId)
           'we do not need any event. Sets application state to "e.Cancel = False"

           Return True
       End Function

	Private Function IGUIDataServer_DoSaveRequest() As Boolean Implements IGUIDataServer.DoSaveRequest
           Return DoSaveRequest()
	End Function

	Private Function IGUIDataServer_CloseActiveXControlRequest(ByVal astrInvokeId As String) As Boolean Implements IGUIDataServer.CloseActiveXControlRequest
           Return RtContext.FDTContainer.CloseActiveXControlRequest(astrInvokeId)
       End Function

       ''' <summary>
       ''' Queued by OpenActiveXControlRequest with the number of GUIs seen before the request. When
       ''' that number grew, the new GUI selects its node itself; otherwise this broadcasts
       ''' "functionId:nodeId" as the subnode to select.
       ''' </summary>
       Private Sub CheckGuiFunctionCountAndSelectSubNode(ByVal aFuncCall As CDtmFunctionCall, ByVal aOldGuiCount As Integer)
           If m_GuiObserver Is Nothing OrElse aFuncCall Is Nothing OrElse aFuncCall.NodeId = CDtmFunctionCall.CEmptyNode Then
               Exit Sub
           End If

           Dim strFunctionId As String = aFuncCall.FunctionId.ToString
           Dim aGuis() As IGUIObserver = m_GuiObserver.GetGuis(strFunctionId)
           ' Exits before ReleaseAssociatedInformation when the number grew, so the function call
           ' keeps its information in that case.
           If aGuis.Length > aOldGuiCount Then
               Exit Sub
           End If

           'This Function was called after the FDT creates a new ActiveX-Control. Therefore the aGuis contains
           'only the previous Guilist. If the new GUI registeres itself to the m_GuiObserver during the BeginProcess+EndProcess
           'method it will at least increase the registered GUI count.
           'In this case we don´t have to do anything, because only the current selected GUI around the current node are refreshing them
           'self.
           'Otherwise we boardcast a selectsubnode to support the visualisation at the GUI after the ActivityControl is initialized.

           GUIEvent(IGUIObserver.GuiManEventType.GuiManEventSelectSubNode, String.Concat(strFunctionId, ":", aFuncCall.NodeId.ToString))

           aFuncCall.ReleaseAssociatedInformation(RtContext)
       End Sub
	''' <summary>
	''' Asks the container to open a control for a function and an optional node. For example, "12"
	''' and "" give function 12 with CEmptyNode; text that is not numeric is traced and gives False.
	''' </summary>
	Private Function IGUIDataServer_OpenActiveXControlRequest(ByVal aFunctionId As String, ByVal aNodeId As String) As Boolean Implements IGUIDataServer.OpenActiveXControlRequest
		Dim nNodeId As Integer
           Dim iFuncId As Integer

           If Not Integer.TryParse(aFunctionId, iFuncId) Then
               'invalid FunctionId
               m_DtmServerContext.Tracer.ReportMessage(String.Format("Invalid functionId: '{0,1}'. The functionId could not be converted to an integer!", aFunctionId), ITracer.RTSeverity.Error)
               Return False
           End If
		nNodeId = CDtmFunctionCall.CEmptyNode
		If (aNodeId <> String.Empty) AndAlso Not Integer.TryParse(aNodeId, nNodeId) Then
			'invalid nodeid
               m_DtmServerContext.Tracer.ReportMessage(String.Format("Invalid nodeId: '{0,1}'. The nodeId could not be converted to an integer!", aNodeId), ITracer.RTSeverity.Error)
               Return False
           End If

           'Created FunctionCall object
           Dim aGuis() As IGUIObserver = Nothing
           ' The GUIs already open for this function are recorded before the request, so the
           ' queued check can compare counts afterwards.
           If m_GuiObserver IsNot Nothing Then
               aGuis = m_GuiObserver.GetGuis(aFunctionId)
           End If
           Dim aFuncCall As CDtmFunctionCall = New CDtmFunctionCall(RtContext, iFuncId, nNodeId)

           ' The container gets the function call as XML; if it refuses, the call's stored
           ' information is released at once.
           Dim bOK As Boolean = RtContext.FDTContainer.OpenActiveXControlRequest(RtContext.SystemTag, aFuncCall.CreateXML(RtContext))
           'Release Memory which should only be stored over the transaction when the Private function only has two return parameters 
           'error- and statuscode or the Activex control started successfully.
           If Not bOK Then
               aFuncCall.ReleaseAssociatedInformation(RtContext)
           End If

           'Check if a new GUI is created and if the last GUI failed to set the subnode notification the second GUI at the node was it
           If aGuis IsNot Nothing AndAlso aGuis.Length > 0 Then
               'At least one old Gui is present at the node.
               bOK = True
               If aFuncCall.NodeId <> CDtmFunctionCall.CEmptyNode Then
                   'force that the second activity is also selected at the current node after the gui
                   'was reinitialization.
                   With RtContext.DtmInterface.InQueue
                       .AsyncInvoke(Me, GetNonPublicInstanceMethod("CheckGuiFunctionCountAndSelectSubNode"), aFuncCall, aGuis.Length)
                   End With
               End If
           End If
           Return bOK
       End Function

#Region "SaveIndicationHandler"
       ''' <summary>
       ''' Handler wired in both constructors; it turns every data set change into a client data set
       ''' change broadcast.
       ''' </summary>
       Private Sub OnDataSetChanged(ByVal sender As Object, ByVal e As EventArgs)
           'boardcast data change
           GUIEvent(IGUIObserver.GuiManEventType.GuiManEventClientDataSetChanged)
       End Sub
#End Region
       '***end of IGUIDataServer
   End Class
