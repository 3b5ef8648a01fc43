' Adapts the generic data-server mirror to the DTM runtime and exposes it to the GUI through
' IGUIMirror. The factory overrides create DTM blocks, groups and parameters, and each Done*
' callback first lets the base class finish, then updates the dataset state in the server context
' and raises a GUI event through the owning CDtmServer. Parameter value changes and stopped GUI
' recordings are written to the runtime audit trail, except when the context is a sub server.
' Dataset persistence and auditing loop over the CDtmBlock entries of Blocks. Print requests from
' the GUI are stored in a hashtable keyed by function id until GetGUIPrintRequest takes each one
' out once.
Imports System.Collections
Imports System.Windows.Forms
Imports MIDETRA.DTM.GUI
Imports ICS.Libraries.Core
Imports ICS.Libraries.EventLog
Imports MIDETRA.DTM.Global
Imports MIDETRA.DTM.Global.MsgDictionary
Imports MIDETRA.DTM.Global.Tracing
Imports MIDETRA.DTM.FDT.ComTypes
Imports MIDETRA.DTM.FDT.Runtime
Imports MIDETRA.DTM.Model.PrivateFunctions
Imports MIDETRA.DTM.Model.DataModel
Imports MIDETRA.DTM.Model.DataServer
Imports MIDETRA.DTM.MsgResources.StatusCodes
Imports MIDETRA.DTM.GUI.Interface.Remoting
Imports ICS.Libraries.ProcessModel

''' <summary>
''' Both constructors set the owning server and its context from the server passed in, so every
''' later call reaches the tracer, messages, data state and RTContext through these two fields.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class CDtmMirror
    Inherits Model.DataServer.CMirror
    Implements IGUIMirror

    ''' <summary>
    ''' Owning server; every GUI notification in this class is raised through its GUIEvent method.
    ''' </summary>
    Private m_Server As CDtmServer = Nothing
    ''' <summary>
    ''' Context taken from m_Server; protected so derived mirrors use the same context for tracing,
    ''' dictionary messages and DtmDataState.
    ''' </summary>
    Protected m_DtmServerContext As CDtmServerContext = Nothing

    ''' <summary>
    '''   Contains all functioncall from GUI for printing outputs from one function.
    '''   The key of the collection (integer) is the FunctionId
    '''   The value of the collection is the CDtmPrintFunctionCall
    ''' </summary>
    Private m_GuiPrintFunctionCall As New Hashtable
    ''' <summary>
    ''' The server is passed to the base class as its transaction provider and is also kept typed in
    ''' m_Server.
    ''' </summary>
    Public Sub New(ByVal aServer As CDtmServer)
        MyBase.New(aServer)
        m_Server = aServer
        m_DtmServerContext = aServer.DtmServerContext
    End Sub
    ''' <summary>
    ''' Cloning constructor: the context comes from the new server, not from the source mirror, and
    ''' the clone provider is told that the source mirror's context corresponds to this clone's
    ''' context.
    ''' </summary>
    Protected Sub New(ByVal aMirror As CDtmMirror, ByVal aServer As CDtmServer, ByVal aProvider As ICloneProvider)
        MyBase.New(aMirror, aServer, aProvider)
        m_Server = aServer
        m_DtmServerContext = aServer.DtmServerContext
        aProvider.Register(aMirror.m_DtmServerContext, m_DtmServerContext)
    End Sub

#Region " Implement GUI interface"

    ''' <summary>
    '''   Mapping from the runtime user information "MIDETRA.DTM.FDT.Runtime.CRTUserInformation" to the GUI-
    '''	enum "MIDETRA.DTM.GUI.Interface.UserRoleStates"
    ''' </summary>
    Public Shared Function FDTUserRoleToGUIUserRole(ByVal aUserInformation As MIDETRA.DTM.FDT.Runtime.CRTUserInformation) As MIDETRA.DTM.GUI.Interface.UserRoleStates
        ' Flags are checked before the level: Administrator wins over OemService, which wins over
        ' UserLevel, so a user with both flags set maps to Administrator. A UserLevel outside the
        ' four cases falls through and the function returns the enum's default (zero) value.
        If aUserInformation.Administrator Then
            Return MIDETRA.DTM.GUI.Interface.UserRoleStates.Administrator
        ElseIf aUserInformation.OemService Then
            Return MIDETRA.DTM.GUI.Interface.UserRoleStates.OEMService
        Else
            Select Case aUserInformation.UserLevel
                Case MIDETRA.DTM.FDT.Runtime.CRTUserInformation.RTDtmUserLevel.User
                    Return MIDETRA.DTM.GUI.Interface.UserRoleStates.User
                Case MIDETRA.DTM.FDT.Runtime.CRTUserInformation.RTDtmUserLevel.Service
                    Return MIDETRA.DTM.GUI.Interface.UserRoleStates.Service
                Case MIDETRA.DTM.FDT.Runtime.CRTUserInformation.RTDtmUserLevel.Engineer
                    Return MIDETRA.DTM.GUI.Interface.UserRoleStates.Engineer
                Case MIDETRA.DTM.FDT.Runtime.CRTUserInformation.RTDtmUserLevel.Expert
                    Return MIDETRA.DTM.GUI.Interface.UserRoleStates.Expert
            End Select
        End If
    End Function

    ''' <summary>
    ''' Only a succeeded order changes the state. A complete order gives Valid; an incomplete one
    ''' gives PartialInvalid when invalid modifications exist and PartialValid otherwise. A failed
    ''' order leaves DataSetState as it was.
    ''' </summary>
    Private Sub EvaluateDataSetStateFromOrder(ByVal aOrder As COrder)
        If aOrder.IsSucceeded Then
            Dim daState As MIDETRA.DTM.FDT.Runtime.CRTDtmDataState.RTDtmDataSetState
            daState = MIDETRA.DTM.FDT.Runtime.CRTDtmDataState.RTDtmDataSetState.PartialValid
            If aOrder.IsComplete Then
                daState = MIDETRA.DTM.FDT.Runtime.CRTDtmDataState.RTDtmDataSetState.Valid
            ElseIf IsInvalidModified(False) Then
                daState = MIDETRA.DTM.FDT.Runtime.CRTDtmDataState.RTDtmDataSetState.PartialInvalid
            End If
            m_DtmServerContext.DtmDataState.DataSetState = daState
        End If
    End Sub


#Region " Properties "
    ''' <summary>
    ''' Shortcut to the runtime context held by the server context, used by the GUI members for user
    ''' information, languages, functions and the FDT container.
    ''' </summary>
    Private ReadOnly Property RTContext() As MIDETRA.DTM.FDT.Runtime.CRTContext
        Get
            Return m_DtmServerContext.RTContext
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Zero turns logging off; any other value, negative ones included, turns on logging with
    ''' required evaluation. Overridable so derived mirrors can map the modes differently.
    ''' </summary>
    Protected Overridable Function LogModeToRTLogErrorsMode(ByVal nLoggingMode As Integer) As MIDETRA.DTM.FDT.Runtime.CRTFdtContainerInterface.RTLogErrorsMode
        If nLoggingMode = 0 Then
            Return MIDETRA.DTM.FDT.Runtime.CRTFdtContainerInterface.RTLogErrorsMode.no_logging
        Else
            Return MIDETRA.DTM.FDT.Runtime.CRTFdtContainerInterface.RTLogErrorsMode.logging_and_evaluation_required
        End If
    End Function

    ''' <summary>
    '''  Factory for CDtmBlock objects
    ''' </summary>
    ''' <returns>CDtmBlock</returns>
    Protected Overrides Function CreateBlock() As CProcessBlock
        ' Blocks get the server context and this mirror, which lets them read the runtime and call
        ' back into the mirror.
        Return New CDtmBlock(m_DtmServerContext, Me)
    End Function


    ''' <summary>
    '''   Factory for CDtmGroup objects
    ''' </summary>
    ''' <returns>CDtmGroup</returns>
    Protected Overrides Function CreateGroup() As CProcessGroup
        Return New CDtmGroup(Me)
    End Function

    Protected Overrides Function CreateIComParameter(ByVal aTransId As IProcessTransId) As CProcessTag
        Return New CDtmParameter(aTransId)
    End Function

    ''' <summary>
    ''' The base callback runs first; when it returns False nothing here runs and False is passed
    ''' on. Otherwise the dataset state is updated from the order and the GUI gets a read-done event
    ''' whose shape depends on whether the group is read cyclically.
    ''' </summary>
    Protected Overrides Function DoneReadGroup(ByVal aTransClient As Model.DataServer.CTransClient, ByVal aOrder As CProcessOrder) As Boolean
        If Not MyBase.DoneReadGroup(aTransClient, aOrder) Then
            Return False
        End If
        m_DtmServerContext.Tracer.ReportMessage("CDtmMirror.DoneReadGroup: Callback of CMirror.ReadNodeParameter called ", ITracer.RTSeverity.Normal)

        Dim daOrder As Model.DataModel.COrder = DirectCast(aOrder, Model.DataModel.COrder)
        EvaluateDataSetStateFromOrder(daOrder)

        Dim daSuccess As Boolean = False
        Dim daInvokeId As String = Nothing
        ' The transaction client must be a CTransGroup here; DirectCast throws
        ' InvalidCastException for any other type.
        Dim daGroup As CTransGroup = DirectCast(aTransClient, CTransGroup)
        daSuccess = daOrder.IsSucceeded
        ' A complete order reports an empty invoke id; an incomplete one reports the client's id,
        ' so the GUI can tell a finished job from one still in progress.
        daInvokeId = If(daOrder.IsComplete, String.Empty, aTransClient.InvokeId)
        Dim daJobStopped As Boolean
        ' A cyclic event carries a third value, True only when the job is still running and the
        ' read succeeded. Example: cyclic group, job not stopped, read failed gives {id, False,
        ' False} followed by a cancel event.
        If Not daGroup.IsCyclic Then
            m_Server.GUIEvent(IGUIObserver.GuiManEventType.DoneReadGroupParameter, New Object() {daInvokeId, daSuccess})
        Else
            daJobStopped = (daGroup.Job IsNot Nothing AndAlso daGroup.Job.IsStopped)
            m_Server.GUIEvent(IGUIObserver.GuiManEventType.DoneReadGroupParameterCyclic, New Object() {daInvokeId, daSuccess, Not daJobStopped AndAlso daSuccess})
            If Not daSuccess Then
                ' Treat this as cancelled parameter read
                m_Server.GUIEvent(IGUIObserver.GuiManEventType.CancleReadWriteParameter, Nothing)
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Unlike DoneReadGroup, a finished parameter-list read only updates the dataset state and
    ''' raises no GUI event.
    ''' </summary>
    Protected Overrides Function DoneReadParamList(ByVal aTransClient As Model.DataServer.CTransClient, ByVal aOrder As CProcessOrder) As Boolean
        If Not MyBase.DoneReadParamList(aTransClient, aOrder) Then
            Return False
        End If
        m_DtmServerContext.Tracer.ReportMessage("CDtmMirror.DoneReadParamList: Callback of CMirror.ReadParameter called ", ITracer.RTSeverity.Normal)

        Dim daOrder As Model.DataModel.COrder = DirectCast(aOrder, Model.DataModel.COrder)
        EvaluateDataSetStateFromOrder(daOrder)
        Return True
    End Function

    ''' <summary>
    ''' A finished group write leaves DtmDataState alone and only tells the GUI the invoke id and
    ''' whether the order succeeded.
    ''' </summary>
    Protected Overrides Function DoneWriteGroup(ByVal aTransClient As Model.DataServer.CTransClient, ByVal aOrder As CProcessOrder) As Boolean
        If Not MyBase.DoneWriteGroup(aTransClient, aOrder) Then
            Return False
        End If
        m_DtmServerContext.Tracer.ReportMessage("CDtmMirror.DoneWriteGroup: Callback of CMirror.WriteNodeParameter called ", ITracer.RTSeverity.Normal)

        Dim daSuccess As Boolean = False
        Dim daInvokeId As String = Nothing
        Dim daOrder As Model.DataModel.COrder = DirectCast(aOrder, Model.DataModel.COrder)
        daSuccess = daOrder.IsSucceeded
        daInvokeId = If(daOrder.IsComplete, String.Empty, aTransClient.InvokeId)
        m_Server.GUIEvent(IGUIObserver.GuiManEventType.DoneWriteGroupParameter, New Object() {daInvokeId, daSuccess})
        Return True
    End Function

    ''' <summary>
    ''' Same pattern as DoneWriteGroup, but the GUI receives DoneWriteParameterList.
    ''' </summary>
    Protected Overrides Function DoneWriteParamList(ByVal aTransClient As Model.DataServer.CTransClient, ByVal aOrder As CProcessOrder) As Boolean
        If Not MyBase.DoneWriteParamList(aTransClient, aOrder) Then
            Return False
        End If
        m_DtmServerContext.Tracer.ReportMessage("CDtmMirror.DoneWriteParamList: Callback of CMirror.WriteParameter called ", ITracer.RTSeverity.Normal)

        Dim daSuccess As Boolean = False
        Dim daInvokeId As String = Nothing
        Dim daOrder As Model.DataModel.COrder = DirectCast(aOrder, Model.DataModel.COrder)
        daSuccess = daOrder.IsSucceeded
        daInvokeId = If(daOrder.IsComplete, String.Empty, aTransClient.InvokeId)
        m_Server.GUIEvent(IGUIObserver.GuiManEventType.DoneWriteParameterList, New Object() {daInvokeId, daSuccess})
        Return True
    End Function

    ''' <summary>
    ''' Applies the mapped mode directly to the runtime FDT container.
    ''' </summary>
    Protected Overrides Sub SetLogErrorMode(ByVal nLoggingMode As Integer)
        Me.RTContext.FDTContainer.LogErrorsMode = LogModeToRTLogErrorsMode(nLoggingMode)
    End Sub

    ''' <summary>
    ''' The checks run in order and the inconsistency check only runs when the group is writeable
    ''' for the current user level. On either failure the progress gets the dictionary text at 100
    ''' and a warning box is shown. aProgress must implement IWorkProgress, otherwise DirectCast
    ''' throws.
    ''' </summary>
    Protected Overrides Function CheckGroupWriteCondition(ByVal aGroup As CGroup, _
                                                          ByVal abWriteChildren As Boolean, _
                                                          ByVal aProgress As CCommunicationProgress) As Boolean
        Dim daMessage As String = Nothing
        Dim daReturn As Boolean = True
        If Not aGroup.IsWriteable(Me.UserLevel, abWriteChildren) Then
            daMessage = m_DtmServerContext.GetRuntimeDictionaryMessage("no_commands_for_param_download")
            daReturn = False
        ElseIf aGroup.IsInvalidModified(abWriteChildren, Me.UserLevel, True) Then
            daMessage = m_DtmServerContext.GetRuntimeDictionaryMessage("cannot_start_incon_param_download")
            daReturn = False
        End If
        If daMessage IsNot Nothing Then
            DirectCast(aProgress, Model.DataModel.IWorkProgress).SetMessage(100, daMessage)
            m_DtmServerContext.DisplayMessage(daMessage, Nothing, MessageBoxButtons.OK, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1, Nothing, Nothing)
        End If
        Return daReturn
    End Function

    ''' <summary>
    ''' Reading has a single rule, readability for the current user level; on failure the same
    ''' progress message and warning box as for writing are shown.
    ''' </summary>
    Protected Overrides Function CheckGroupReadCondition(ByVal aGroup As CGroup, ByVal abReadChildren As Boolean, ByVal aProgress As CCommunicationProgress) As Boolean
        Dim daMessage As String = Nothing
        Dim daReturn As Boolean = True
        If Not aGroup.IsReadable(Me.UserLevel, abReadChildren) Then
            daMessage = m_DtmServerContext.GetRuntimeDictionaryMessage("no_commands_for_param_upload")
            daReturn = False
        End If
        If daMessage IsNot Nothing Then
            DirectCast(aProgress, Model.DataModel.IWorkProgress).SetMessage(100, daMessage)
            m_DtmServerContext.DisplayMessage(daMessage, Nothing, MessageBoxButtons.OK, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1, Nothing, Nothing)
        End If
        Return daReturn
    End Function

    ''' <summary>
    ''' The base class decides writeability; this override only adds a warning box about an
    ''' inconsistent download when the base refuses.
    ''' </summary>
    Protected Overrides Function IsParamListWriteable(ByVal aParamList As CProcessTagList, ByVal aProgress As CCommunicationProgress) As Boolean
        If MyBase.IsParamListWriteable(aParamList, aProgress) Then
            Return True
        End If

        m_DtmServerContext.DisplayMessage(m_DtmServerContext.GetRuntimeDictionaryMessage("cannot_start_incon_param_download"), Nothing, MessageBoxButtons.OK, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1, Nothing, Nothing)
        Return False

    End Function


    ''' <summary>
    ''' The old value is read before the base call so the change can be audited. After a successful
    ''' set, both values are compared as strings from XmlHelpers.ValueToString and an audit event
    ''' for the instance dataset is sent only when the strings differ. Example: old 5 and new 5 give
    ''' no event. A sub server skips both reads and the audit.
    ''' </summary>
    Protected Overrides Function IParameterNotify_SetValue(ByVal astrClient As String, ByVal aParameter As Model.DataModel.CParameter, ByVal aValue As CProcessValue, ByVal abForced As Boolean) As Boolean
        Dim daParameter As CDtmParameter = DirectCast(aParameter, CDtmParameter)
        Dim daOldValue As Object = Nothing
        If Not m_DtmServerContext.IsSubServer Then
            daParameter.GetValue(daOldValue)
        End If
        Dim daRetVal As Boolean = MyBase.IParameterNotify_SetValue(astrClient, daParameter, aValue, abForced)
        If daRetVal AndAlso (Not m_DtmServerContext.IsSubServer) Then
            With m_DtmServerContext.XmlHelpers
                Dim daNewValue As Object = Nothing
                daParameter.GetValue(daNewValue)
                If .ValueToString(daOldValue) <> .ValueToString(daNewValue) Then
                    Dim daEvent As New CRTAuditTrail.CRTAuditTrailVariableEvent(daParameter.FullName, CRTAuditTrail.RTAuditTrailEventTarget.InstanceDataSet)
                    daEvent.OldValue = .ValueToString(daOldValue)
                    daEvent.NewValue = .ValueToString(daNewValue)
                    m_DtmServerContext.RTContext.AuditTrail.OnEvents(daEvent)
                End If
            End With
        End If
        Return daRetVal
    End Function
#Region " WriteDataSet Interface "
    ''' <summary>
    ''' Enters the global load action, then lets each CDtmBlock read its values; other entries of
    ''' Blocks are skipped. The result counts blocks that read at least one item, not items.
    ''' Synchronize and ResolveTagsWait run after the loop; an exception is logged, skips them, and
    ''' returns the count reached so far.
    ''' </summary>
    Public Function ReadFromPropBag(ByVal aPropBag As FDT.Runtime.CRTPropertyBag) As Integer
        Dim daCount As Integer = 0
        Dim daBlock As CDtmBlock
        Try
            CallContext.EnterGlobalAction(CCallContext.eAction.FdtLoadDtmDataSet)
            For daIndex As Integer = 0 To Me.Blocks.Count - 1
                daBlock = CDtmBlock.TryCast(Blocks(daIndex))
                If daBlock IsNot Nothing AndAlso daBlock.ReadFromPropBag(aPropBag) > 0 Then
                    daCount += 1
                End If
            Next
            Me.Synchronize(True, False)
            Me.ResolveTagsWait()
        Catch Ex As Exception
            CTraceLog.TraceErrorExceptionCC(EventLog, Ex)
        End Try
        Return daCount
    End Function
    ''' <summary>
    ''' Each block writes using the mirror's parameter history; the count again means blocks that
    ''' wrote something. No synchronization follows a write, and exceptions are logged with the
    ''' partial count returned.
    ''' </summary>
    Public Function WriteToPropBag(ByVal aPropBag As FDT.Runtime.CRTPropertyBag) As Integer
        Dim daCount As Integer = 0
        Dim daBlock As CDtmBlock

        Try
            Dim daParamHistory As ICS.Libraries.ProcessModel.IProcessHistory = Me.ParamHistory
            CallContext.EnterGlobalAction(CCallContext.eAction.FdtWriteDtmDataSet)

            For daIndex As Integer = 0 To Me.Blocks.Count - 1
                daBlock = CDtmBlock.TryCast(Blocks(daIndex))
                If daBlock IsNot Nothing AndAlso daBlock.WriteToPropBag(daParamHistory, aPropBag) > 0 Then
                    daCount += 1
                End If
            Next
        Catch Ex As Exception
            CTraceLog.TraceErrorExceptionCC(EventLog, Ex)
        End Try
        Return daCount
    End Function
#End Region

    ''' <summary>
    ''' Each CDtmBlock appends its audit events for the originator to aAudit; the return value is
    ''' the number of blocks that added at least one entry, so callers can test it against zero.
    ''' </summary>
    Public Function Audit(ByVal aOriginator As IHistoryLinkOriginator, ByVal aAudit As ArrayList) As Integer
        ' Get audit for a entire dataset
        Dim daCount As Integer = 0
        Dim daBlock As CDtmBlock
        Try
            Dim daParamHistory As ICS.Libraries.ProcessModel.IProcessHistory = Me.ParamHistory
            For daIndex As Integer = 0 To Me.Blocks.Count - 1
                daBlock = CDtmBlock.TryCast(Blocks(daIndex))
                If daBlock IsNot Nothing AndAlso daBlock.Audit(aOriginator, daParamHistory, aAudit) > 0 Then
                    daCount += 1
                End If
            Next
        Catch Ex As Exception
            CTraceLog.TraceErrorExceptionCC(EventLog, Ex)
        End Try
        Return daCount
    End Function

    ''' <inheritdoc/>
    Public Overloads Function GetParameters(ByVal astrParameterPath As String) As System.Collections.ArrayList
        ' ParameterPath is equal to MIP.Location in FDT 2. In FDT1.2.x it looks like: "DeviceType/<RevisionCounter>/<PD>/"
        Dim daArrayList As New ArrayList
        ' Blocks rejected by IsFilteredBlock for the given path add nothing; the others append
        ' their parameters to one shared list, which is returned empty when no block matches.
        Dim daBlock As CDtmBlock
        For daIndex As Integer = 0 To Me.Blocks.Count - 1
            daBlock = CDtmBlock.TryCast(Blocks(daIndex))
            If daBlock IsNot Nothing AndAlso Not CDtmBlock.IsFilteredBlock(astrParameterPath, daBlock) Then
                daBlock.GetParameters(daArrayList)
            End If
        Next
        Return daArrayList
    End Function

    ''' <inheritdoc/>
    Public Function GetRootGroupOfFunction(ByVal astrFuncId As String) As CDtmGroup
        ' An empty id goes straight to the root group. An unknown id logs a warning and also falls
        ' back to the root group instead of returning Nothing.
        Dim daRootGroup As CDtmGroup
        If astrFuncId <> String.Empty Then
            daRootGroup = GetGroup(astrFuncId)
            If daRootGroup IsNot Nothing Then
                Return daRootGroup
            End If
            CTraceLog.TraceWarningCC(EventLog, "No tree item in treetable for dtm function {0} found", astrFuncId)
        End If
        Return DirectCast(GetRootGroup(), CDtmGroup)
    End Function

    ''' <inheritdoc/>
    Public Function GetGroup(ByVal astrGroupId As String) As CDtmGroup
        ' Typed wrapper over the base lookup: a missing id gives Nothing, while a group of another
        ' type makes DirectCast throw.
        Return DirectCast(MyBase.GetGroup(astrGroupId), CDtmGroup)
    End Function

    ''' <inheritdoc/>
    Public Function GetGUIPrintRequest(ByVal aFunctionId As Integer) As CDtmPrintFunctionCall
        ' A request can be taken only once: it is removed on retrieval, so a second call with the
        ' same id returns Nothing. The key is the function id from the call XML, not the group id
        ' stored in the request.
        If Not m_GuiPrintFunctionCall.ContainsKey(aFunctionId) Then
            Return Nothing
        End If

        Dim daFunctionCall As CDtmPrintFunctionCall = DirectCast(m_GuiPrintFunctionCall.Item(aFunctionId), CDtmPrintFunctionCall)
        m_GuiPrintFunctionCall.Remove(aFunctionId)
        Return daFunctionCall
    End Function

#Region "Cloning"
    ''' <summary>
    ''' The transaction provider must be a CDtmServer; the cloning constructor takes its context
    ''' from it.
    ''' </summary>
    Public Overrides Function Clone(ByVal aTransProvider As IProcessTransProvider, ByVal aCloneProvider As ICloneProvider) As CProcessMirror
        Return New CDtmMirror(Me, DirectCast(aTransProvider, CDtmServer), aCloneProvider)
    End Function
#End Region

#Region "GUI connector for CGuiMan"

    ''' <summary>
    '''  Property Environment
    ''' </summary>
    Private ReadOnly Property GUIMirrorEnvironment() As IGUIAppEnvironment Implements IGUIMirror.Environment
        Get
            ' The base environment must be a CDtmAppEnvironment, otherwise DirectCast throws.
            Return DirectCast(MyBase.Environment, CDtmAppEnvironment)
        End Get
    End Property

    ''' <summary>
    ''' Forwards to the typed GetGroup; a missing group reaches the GUI as Nothing.
    ''' </summary>
    Private Function GUIMirrorGetGroup(ByVal astrGroupId As String) As MIDETRA.DTM.GUI.Interface.Remoting.IGUINavigationNode Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIMirror.GetGroup
        Return GetGroup(astrGroupId)
    End Function

    ''' <summary>
    ''' Same root-group fallback as GetRootGroupOfFunction.
    ''' </summary>
    Private Function GUIMirrorGetRootGroupOfFunction(ByVal astrFuncId As String) As MIDETRA.DTM.GUI.Interface.Remoting.IGUINavigationNode Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIMirror.GetRootGroupOfFunction
        Return GetRootGroupOfFunction(astrFuncId)
    End Function

    ''' <summary>
    ''' The GUI invoke id is wrapped in a history client that identifies the recorded changes to
    ''' restore.
    ''' </summary>
    Private Sub GUIMirrorRestoreRecorded(ByVal astrInvokeId As String) Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIMirror.RestoreRecorded
        RestoreFromHistory(New CHistoryClient(astrInvokeId))
    End Sub

    ''' <summary>
    ''' Outside a sub server, opens an audit sequence, collects every block's audit events for this
    ''' invoke id and submits them as one typed array before closing the sequence; if the sequence
    ''' does not open, nothing is audited. The history link is cleared before ClearHistory runs. A
    ''' sub server only clears the history.
    ''' </summary>
    Private Sub GUIMirrorStopRecording(ByVal astrInvokeId As String) Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIMirror.StopRecording
        Dim daHistory As New CHistoryClient(astrInvokeId)

        If Not m_DtmServerContext.IsSubServer Then
            Dim daSequence As String = String.Empty
            With RTContext.AuditTrail
                daSequence = .StartSequence(GetDictonaryText("audittrail_store_from_GUI_to_instancedataset"), CRTAuditTrail.RTAuditTrailEventType.Write, CRTAuditTrail.RTAuditTrailEventTarget.InstanceDataSet)
                If .IsSequenceOpened(daSequence) Then
                    Dim daAuditTrailEvents As New ArrayList
                    Audit(daHistory, daAuditTrailEvents)
                    ' ToArray needs every collected item to be a CRTAuditTrailEvent; any other
                    ' item makes it throw InvalidCastException.
                    .OnEvents(daSequence, DirectCast(daAuditTrailEvents.ToArray(GetType(CRTAuditTrail.CRTAuditTrailEvent)), CRTAuditTrail.CRTAuditTrailEvent()))
                    .EndSequence(daSequence)
                End If
            End With
            daHistory.Link = Nothing
        End If
        ClearHistory(daHistory, Nothing)
    End Sub

    ''' <inheritdoc/>
    Private ReadOnly Property GUIMirrorUserLevel() As Integer Implements IGUIMirror.UserLevel
        Get
            Return MyBase.UserLevel
        End Get
    End Property

    ''' <inheritdoc/>
    Private ReadOnly Property GUIMirrorUserRole() As MIDETRA.DTM.GUI.Interface.UserRoleStates Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIMirror.UserRole
        Get
            ' Converted on every read, so role changes in the runtime user information show up
            ' immediately.
            Return FDTUserRoleToGUIUserRole(RTContext.UserInformation)
        End Get
    End Property

    ''' <summary>
    ''' Or does not short-circuit, so both the controlling and the group registration always run;
    ''' the result is True when either of them succeeded. Each call wraps the observer in a new
    ''' CDtmTrigger.
    ''' </summary>
    Private Function GUIMirrorRegisterGroup(ByVal astrGroupId As String, _
                                           ByVal astrAspect As String, _
                                           ByVal aTrigger As MIDETRA.DTM.GUI.Interface.Remoting.IGUIObserver, _
                                           ByVal abNotify As Boolean) As Boolean Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIMirror.RegisterGroup
        Dim daTrigger As New CDtmTrigger(aTrigger)
        Return RegisterControling(CDtmParameter.eControlingContext.CxcontGui, astrGroupId, daTrigger) Or Me.RegisterGroup(astrGroupId, astrAspect, daTrigger, abNotify)
    End Function

    Private Function GUIMirrorDeregisterGroup(ByVal astrGroupId As String, _
                                             ByVal astrAspect As String, _
                                             ByVal aTrigger As MIDETRA.DTM.GUI.Interface.Remoting.IGUIObserver, _
                                             ByVal abNotify As Boolean) As Boolean Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIMirror.DeregisterGroup
        Dim daTrigger As New CDtmTrigger(aTrigger)
        ' Mirrors RegisterGroup: both deregistrations always run and either success gives True.
        Return DeregisterControling(CDtmParameter.eControlingContext.CxcontGui, astrGroupId, daTrigger) Or Me.DeregisterGroup(astrGroupId, astrAspect, daTrigger, abNotify)
    End Function

    Private Function GUIMirrorReadGroupParameter(ByVal astrGuiId As String, _
                                                ByVal astrGroupId As String, _
                                                ByVal astrAspect As String, _
                                                ByVal aReadChilds As Boolean) As Boolean Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIMirror.ReadGroupParameter
        ' Returns False for an unknown group or a refused read; the read result itself reaches the
        ' GUI later through DoneReadGroup. No progress object is passed.
        Dim daRootGroup As CDtmGroup = GetGroup(astrGroupId)
        If daRootGroup Is Nothing Then
            Return False
        End If

        If Not ReadGroup(astrGuiId, daRootGroup, aReadChilds, Nothing) Then
            Return False
        End If

        m_DtmServerContext.Tracer.ReportMessage("CDtmMirror.IGUIMirror_ReadGroupParameter: CMirror.ReadGroup was successful called", ITracer.RTSeverity.Normal)
        Return True
    End Function

    Private Function GUIMirrorWriteGroupParameter(ByVal astrGuiId As String, _
                                                 ByVal astrGroupId As String, _
                                                 ByVal aAspect As String, _
                                                 ByVal aWriteChilds As Boolean) As Boolean Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIMirror.WriteGroupParameter
        ' Same flow as the group read, with completion reported later through DoneWriteGroup.
        Dim daRootGroup As CDtmGroup = GetGroup(astrGroupId)
        If daRootGroup Is Nothing Then
            Return False
        End If

        If Not WriteGroup(astrGuiId, daRootGroup, aWriteChilds, Nothing) Then
            Return False
        End If

        m_DtmServerContext.Tracer.ReportMessage("CDtmMirror.IGUIMirror_IWriteGroupParameter: CMirror.WriteGroup was successful called", ITracer.RTSeverity.Normal)
        Return True
    End Function

    Private Function GUIMirrorDoParameterAction(ByVal astrGuiId As String, _
                                               ByVal aParameter As MIDETRA.DTM.GUI.Interface.Remoting.IGUIParameter) As Boolean Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIMirror.DoParameterAction
        ' The parameter is looked up by name. DoneWriteParameter is raised as soon as
        ' WriteParameter returns True, not from a completion callback.
        If Not WriteParameter(astrGuiId, aParameter.Name) Then
            Return False
        End If

        m_DtmServerContext.Tracer.ReportMessage("CDtmMirror.IGUIMirror_DoParameterAction: CMirror.WriteParameter was successful called", ITracer.RTSeverity.Normal)

        m_Server.GUIEvent(IGUIObserver.GuiManEventType.DoneWriteParameter, Nothing)
        Return True
    End Function

    Private Function GUIMirrorCyclicRefreshGroupParameter(ByVal anMilliseconds As Integer, _
                                                         ByVal astrGuiId As String, _
                                                         ByVal astrGroupId As String, _
                                                         ByVal astrAspect As String, _
                                                         ByVal aReadChilds As Boolean) As Boolean _
                                                         Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIMirror.CyclicRefreshGroupParameter
        ' The group must exist even for stopping, so an unknown id returns False without stopping
        ' anything.
        Dim daGroup As CDtmGroup = GetGroup(astrGroupId)
        If daGroup Is Nothing Then
            Return False
        End If


        ' A positive period starts cyclic reading and zero or less stops it. Example: 500 starts a
        ' 500 ms cycle if the group is readable for m_nUserLevel without children; 0 raises the
        ' cancel event first and then returns StopReadGroupCyclic's result.
        If anMilliseconds > 0 Then ' start read group
            If Not daGroup.IsReadable(m_nUserLevel, False) Then
                Return False
            Else
                If Not StartReadGroupCyclic(astrGuiId, daGroup, aReadChilds, False, anMilliseconds) Then
                    Return False
                Else
                    m_Server.GUIEvent(IGUIObserver.GuiManEventType.DoneStartReadGroupParameterCyclic, Nothing)
                    Return True
                End If
            End If
        Else
            m_Server.GUIEvent(IGUIObserver.GuiManEventType.CancleReadWriteParameter, Nothing)
            Return StopReadGroupCyclic(astrGuiId, False)
        End If
    End Function

    ''' <summary>
    ''' Needs a non-empty call XML and a node key that parses as Int32; otherwise False. Example:
    ''' XML with function id 7 and node key "42" stores the request under key 7 with FunctionId
    ''' changed to 42 and PrintChilds set.
    ''' </summary>
    Private Function GUIMirrorPrintGroupParameter(ByVal astrFunctionCall As String, ByVal astrNodeKey As String, ByVal aPrintChilds As Boolean) As Boolean Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIMirror.PrintGroupParameter
        If astrFunctionCall = String.Empty Then
            Return False
        End If

        Dim daFunctionCall As CDtmPrintFunctionCall
        Dim daNodeKey As CVariantValue = CVariantValue.Parse(astrNodeKey, TypeCode.Int32)
        If daNodeKey.IsEmpty Then
            Return False
        End If
        Dim daGroupId As Integer
        If Not daNodeKey.GetValue(daGroupId) Then
            Return False
        End If

        daFunctionCall = New CDtmPrintFunctionCall
        daFunctionCall.ReadXML(astrFunctionCall, RTContext)
        Dim daFunctionId As Integer = daFunctionCall.FunctionId
        daFunctionCall.FunctionId = daGroupId
        daFunctionCall.PrintChilds = aPrintChilds
        ' The first stored request for a function id wins; a later one with the same id is not
        ' stored until GetGUIPrintRequest has removed the earlier one. The container is asked to
        ' print in either case, with the original XML.
        If Not m_GuiPrintFunctionCall.ContainsKey(daFunctionId) Then
            m_GuiPrintFunctionCall.Add(daFunctionId, daFunctionCall)
        End If

        RTContext.FDTContainer.OnPrint(RTContext.SystemTag, astrFunctionCall)
        Return True
    End Function

    ''' <summary>
    ''' An unmodified root group answers False at once; otherwise a full audit for this GUI's
    ''' history runs into a throwaway list and any block with audit entries means the dataset was
    ''' modified by this GUI.
    ''' </summary>
    Private Function GUIMirrorIsDatasetModifiedByGui(ByVal astrGuiId As String, ByVal astrFuncId As String) As Boolean Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIMirror.IsDatasetModifiedByGui
        Dim daGroup As CDtmGroup = GetRootGroupOfFunction(astrFuncId)
        If Not daGroup.IsModified Then
            Return False
        End If
        Return (Audit(New CHistoryClient(astrGuiId), New ArrayList) > 0)
    End Function

    ''' <summary>
    ''' Always marks persistence as Modified. Inconsistent data gives PartialInvalid; otherwise
    ''' valid changes under the function's root group give PartialValid. With neither, only
    ''' PartialInvalid is raised to PartialValid and states such as Valid are kept.
    ''' </summary>
    Private Sub GUIMirrorUpdateDataSetModified(ByVal astrFuncId As String) Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIMirror.UpdateDataSetModified
        Dim daInconsistentData As Boolean = IsInvalidModified(True)
        With m_DtmServerContext.DtmDataState
            .DataPersistState = MIDETRA.DTM.FDT.Runtime.IRTPersist.RTDataPersistState.Modified
            If daInconsistentData Then
                .DataSetState = FDT.Runtime.CRTDtmDataState.RTDtmDataSetState.PartialInvalid
            Else
                Dim daGroup As MIDETRA.DTM.GUI.Interface.Remoting.IGUINavigationNode = GetRootGroupOfFunction(astrFuncId)
                If daGroup.IsValidModified(True, Me.UserLevel) Then
                    .DataSetState = FDT.Runtime.CRTDtmDataState.RTDtmDataSetState.PartialValid
                Else
                    If .DataSetState = FDT.Runtime.CRTDtmDataState.RTDtmDataSetState.PartialInvalid Then
                        .DataSetState = FDT.Runtime.CRTDtmDataState.RTDtmDataSetState.PartialValid
                    End If
                End If
            End If
        End With
    End Sub

    ''' <inheritdoc/>
    Private ReadOnly Property GUIMirrorLanguageIds() As Integer() Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIMirror.LanguageIds
        Get
            Return RTContext.DtmDeviceInfo.LanguageIds
        End Get
    End Property

    ''' <inheritdoc/>
    Private ReadOnly Property GUIMirrorCurrentLanguageId() As Integer Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIMirror.CurrentLanguageId
        Get
            Return RTContext.CurrentLanguageId
        End Get
    End Property

    ''' <inheritdoc/>
    Private Sub GUIMirrorSetCurrentLanguageId(ByVal anId As Integer) Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIMirror.SetCurrentLanguageId
        ' The runtime is notified after the new id is set, so event handlers read the new
        ' language.
        RTContext.CurrentLanguageId = anId
        'Notify RT 
        RTContext.DtmInterface.DtmEvent(CRTDtmInterface.RTDtmEventType.DeviceCurrentLanguageIdChanged, Nothing)
    End Sub

    ''' <summary>
    ''' A Nothing parameter gives False; any other value must be a CDtmParameter. A successful edit
    ''' clears the parameter's error state, while a failed edit leaves it.
    ''' </summary>
    Private Function GUIMirrorEditParameter(ByVal astrInvokeId As String, ByVal aParameter As MIDETRA.DTM.GUI.Interface.Remoting.IGUIParameter, ByVal aValue As String) As Boolean Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIMirror.EditParameter

        If aParameter Is Nothing Then
            Return False
        End If
        Dim daParameter As CDtmParameter = DirectCast(aParameter, CDtmParameter)

        m_DtmServerContext.Tracer.ReportMessage("CDtmDataModel.EditParameter before call parameter.EditValueWait", ITracer.RTSeverity.Normal)
        Dim daSuccess As Boolean = daParameter.EditValue(astrInvokeId, aValue, Me)
        If daSuccess Then
            daParameter.ClearError()
        End If
        Return daSuccess
    End Function

    ''' <summary>
    ''' Returns False when no function manager exists, the XML does not parse or no cached info
    ''' exists for the function; only the cached info is consulted.
    ''' </summary>
    Private Function GUIMirrorIsFunctionPrintable(ByVal aFunctionCall As String) As Boolean Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIMirror.IsFunctionPrintable
        Dim daFunctionMan As CRTFunctionMan = RTContext.FunctionMan
        If daFunctionMan Is Nothing Then
            Return False
        End If

        Dim daFunctionCall As New CRTFunctionCall
        If Not daFunctionCall.ReadXML(aFunctionCall, RTContext) Then
            Return False
        End If

        Dim daInfo As CRTDtmFunctions.CRTFunctionInfo = daFunctionMan.DtmFunctions.GetCachedFunctionInfo(daFunctionCall.FunctionId)
        If daInfo Is Nothing Then
            Return False
        End If

        Return daInfo.Printable
    End Function

    ''' <summary>
    ''' Valid means the XML parses and the function manager returns an ActiveX control for the call.
    ''' </summary>
    Private Function GUIMirrorIsValidActiveXFunctionCall(ByVal aFunctionCall As String) As Boolean Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIMirror.IsValidActiveXFunctionCall
        Dim daFunctionMan As CRTFunctionMan = RTContext.FunctionMan
        If daFunctionMan Is Nothing Then
            Return False
        End If

        Dim daFunctionCall As New CRTFunctionCall
        If Not daFunctionCall.ReadXML(aFunctionCall, RTContext) Then
            Return False
        End If
        Return daFunctionMan.GetActiveXControl(daFunctionCall) IsNot Nothing
    End Function

    ''' <summary>
    ''' The parameter found by name must be a CDtmParameter, otherwise DirectCast throws.
    ''' </summary>
    Private Function GUIMirrorGetParameter(ByVal astrName As String) As MIDETRA.DTM.GUI.Interface.Remoting.IGUIParameter Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIMirror.GetParameter
        Return DirectCast(GetParameter(astrName), CDtmParameter)
    End Function

    ''' <summary>
    ''' Cancels the transaction started under this GUI id; the result is whatever CancelTransaction
    ''' reports.
    ''' </summary>
    Private Function GUIMirrorCancelReadWriteParameter(ByVal astrGuiId As String) As Boolean Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIMirror.CancelReadWriteParameter
        Return CancelTransaction(astrGuiId)
    End Function

#End Region

#End Region
End Class
