' Stand-in for the outside assembly MIDETRA.DTM.Model.DataServer: the mirror of the device data and its transaction clients.
Namespace MIDETRA.DTM.Model.DataServer

    ''' <summary>
    ''' A client of a transaction (a read or write of parameters or groups).
    ''' </summary>
    Public Class CTransClient

        Friend m_strInvokeId As String
        Friend m_Order As Global.MIDETRA.DTM.Model.DataModel.COrder

        ''' <summary>
        ''' The mirror's Done... function that hears of the end of the transaction; Nothing for none.
        ''' </summary>
        Friend m_Done As System.Func(Of CTransClient, Global.ICS.Libraries.ProcessModel.CProcessOrder, Boolean)

        Public ReadOnly Property InvokeId() As String
            Get
                Return m_strInvokeId
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Transaction client of a group read or write, one-shot or cyclic.
    ''' </summary>
    Public Class CTransGroup
        Inherits CTransClient

        ''' <summary>
        ''' The cyclic job of a cyclic group transaction.
        ''' </summary>
        Public Class CJob

            Friend m_Group As Global.MIDETRA.DTM.Model.DataModel.CGroup
            Friend m_bChildren As Boolean
            Friend m_nPeriod As Integer
            Friend m_Timer As System.Threading.Timer
            Friend m_bStopped As Boolean

            Public ReadOnly Property IsStopped() As Boolean
                Get
                    Return m_bStopped
                End Get
            End Property
        End Class

        Friend m_Job As CJob

        ''' <summary>
        ''' A read of a cyclic job (its Job).
        ''' </summary>
        Public ReadOnly Property IsCyclic() As Boolean
            Get
                Return m_Job IsNot Nothing
            End Get
        End Property

        Public ReadOnly Property Job() As CJob
            Get
                Return m_Job
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Mirror of the device data: blocks of parameters, the group tree, the dependency tables,
    ''' and the transactions of the GUIs and of the frame. Blocks, groups and parameters are
    ''' created through the overridable factories of the derived mirror.
    ''' </summary>
    Public MustInherit Class CMirror
        Inherits Global.ICS.Libraries.ProcessModel.CProcessMirror
        Implements Global.MIDETRA.DTM.Model.DataModel.IMirrorGlobalData

        Private m_Server As CTransServer
        Private ReadOnly m_Blocks As New System.Collections.Generic.List(Of Global.ICS.Libraries.ProcessModel.CProcessBlock)
        Private ReadOnly m_Parameters As New System.Collections.Generic.Dictionary(Of String, Global.MIDETRA.DTM.Model.DataModel.CParameter)
        Private ReadOnly m_Groups As New System.Collections.Generic.Dictionary(Of String, Global.MIDETRA.DTM.Model.DataModel.CGroup)
        Private ReadOnly m_ComParameters As New System.Collections.Generic.Dictionary(Of String, Global.MIDETRA.DTM.Model.DataModel.CParameter)
        Private m_RootGroup As Global.MIDETRA.DTM.Model.DataModel.CGroup
        Private m_strSystemTag As String
        Private m_strDeviceName As String

        ''' <summary>
        ''' Current user level of the mirror.
        ''' </summary>
        Protected m_nUserLevel As Integer

        Public Sub New(ByVal aServer As CTransServer)
            MyBase.New()
            m_Server = aServer
        End Sub

        ''' <summary>
        ''' The mirror of a sub server: the description, instance info, user level and settings
        ''' of aMirror; the blocks follow (CloneContent) once the derived mirror is made.
        ''' </summary>
        Protected Sub New(ByVal aMirror As CMirror, ByVal aServer As CTransServer, ByVal aProvider As Global.ICS.Libraries.Core.ICloneProvider)
            MyBase.New()
            m_Server = aServer
            m_Database = aMirror.m_Database
            m_strSystemTag = aMirror.m_strSystemTag
            m_strDeviceName = aMirror.m_strDeviceName
            m_nUserLevel = aMirror.m_nUserLevel
            SuppressValidation = aMirror.SuppressValidation
            CType(aProvider, Global.ICS.Libraries.Core.CCloneProvider).Pair(aMirror, Me)
        End Sub

        ''' <summary>
        ''' Takes clones of aMirror's blocks (through their SelfClone); the group tree and the
        ''' commands' own parameters are made from the description as Load makes them.
        ''' </summary>
        Friend Sub CloneContent(ByVal aMirror As CMirror, ByVal aProvider As Global.ICS.Libraries.Core.ICloneProvider)
            For Each lOriginal As Global.MIDETRA.DTM.Model.DataModel.CBlock In aMirror.m_Blocks
                Dim lBlock As Global.MIDETRA.DTM.Model.DataModel.CBlock = CType(lOriginal.SelfClone(aProvider), Global.MIDETRA.DTM.Model.DataModel.CBlock)
                m_Blocks.Add(lBlock)
                For lIndex As Integer = 0 To lBlock.Tags.Count - 1
                    m_Parameters(lBlock.Name & "." & CType(lBlock.Tags(lIndex), Global.MIDETRA.DTM.Model.DataModel.CParameter).Name) = CType(lBlock.Tags(lIndex), Global.MIDETRA.DTM.Model.DataModel.CParameter)
                Next
            Next
            LoadGroupsAndComParameters()
        End Sub

        ''' <summary>
        ''' Fills the mirror from the description: every Block through CreateBlock (its
        ''' parameters through the block's CreateTag), the Group tree through CreateGroup (items
        ''' through the group's CreateGroupItem and CreateSeparator), and every Com element of a
        ''' command's Request or Response through CreateIComParameter.
        ''' </summary>
        Friend Sub Load(ByVal aDatabase As CTrovisModelDatabase)
            m_Database = aDatabase
            For Each lDesc As System.Xml.XmlElement In aDatabase.Document.SelectNodes("/DataModel/Blocks/Block")
                Dim lBlock As Global.MIDETRA.DTM.Model.DataModel.CBlock = CType(CreateBlock(), Global.MIDETRA.DTM.Model.DataModel.CBlock)
                lBlock.Load(lDesc)
                m_Blocks.Add(lBlock)
                For lIndex As Integer = 0 To lBlock.Tags.Count - 1
                    Dim lParameter As Global.MIDETRA.DTM.Model.DataModel.CParameter = CType(lBlock.Tags(lIndex), Global.MIDETRA.DTM.Model.DataModel.CParameter)
                    m_Parameters(lBlock.Name & "." & lParameter.Name) = lParameter
                Next
            Next
            LoadGroupsAndComParameters()
        End Sub

        Private Sub LoadGroupsAndComParameters()
            Dim lRoot As System.Xml.XmlElement = CType(m_Database.Document.SelectSingleNode("/DataModel/Groups/Group"), System.Xml.XmlElement)
            If lRoot IsNot Nothing Then m_RootGroup = LoadGroup(lRoot, Nothing)
            For Each lCommand As System.Xml.XmlElement In m_Database.Document.SelectNodes("/DataModel/Commands/Command")
                For Each lCom As System.Xml.XmlElement In lCommand.SelectNodes("Request/Com|Response/Com")
                    Dim lTransId As New Global.MIDETRA.DTM.Model.DataModel.CComTransId(lCommand.GetAttribute("Name"), lCom)
                    m_ComParameters(lTransId.Command & "." & lCom.GetAttribute("Name")) = CType(CreateIComParameter(lTransId), Global.MIDETRA.DTM.Model.DataModel.CParameter)
                Next
            Next
        End Sub

        Private Function LoadGroup(ByVal aDesc As System.Xml.XmlElement, ByVal aParent As Global.MIDETRA.DTM.Model.DataModel.CGroup) As Global.MIDETRA.DTM.Model.DataModel.CGroup
            Dim lGroup As Global.MIDETRA.DTM.Model.DataModel.CGroup = CType(CreateGroup(), Global.MIDETRA.DTM.Model.DataModel.CGroup)
            lGroup.Load(aDesc, aParent, m_Parameters)
            m_Groups(lGroup.Id) = lGroup
            For Each lChild As System.Xml.XmlElement In aDesc.SelectNodes("Group")
                LoadGroup(lChild, lGroup)
            Next
            Return lGroup
        End Function

#Region " Factories and cloning "

        Protected MustOverride Function CreateBlock() As Global.ICS.Libraries.ProcessModel.CProcessBlock

        Protected MustOverride Function CreateGroup() As Global.ICS.Libraries.ProcessModel.CProcessGroup

        Protected MustOverride Function CreateIComParameter(ByVal aTransId As Global.ICS.Libraries.ProcessModel.IProcessTransId) As Global.ICS.Libraries.ProcessModel.CProcessTag

        Public MustOverride Function Clone(ByVal aTransProvider As Global.ICS.Libraries.ProcessModel.IProcessTransProvider, ByVal aCloneProvider As Global.ICS.Libraries.Core.ICloneProvider) As Global.ICS.Libraries.ProcessModel.CProcessMirror

#End Region

#Region " Global data and environment "

        Public ReadOnly Property LabelFormatter() As Global.MIDETRA.DTM.Model.DataModel.CLabelFormatter Implements Global.MIDETRA.DTM.Model.DataModel.IMirrorGlobalData.LabelFormatter
            Get
                Return m_LabelFormatter
            End Get
        End Property

        Private ReadOnly m_LabelFormatter As New Global.MIDETRA.DTM.Model.DataModel.CLabelFormatter
        Private m_Database As CTrovisModelDatabase

        ''' <summary>
        ''' The dictionary text of a text reference ("@Key"); any other text as it is.
        ''' </summary>
        Friend Function Translate(ByVal astrText As String) As String
            Dim lstrKey As String = Nothing
            If Global.MIDETRA.DTM.Model.DataModel.CTrovisLanguageTable.IsTextRef(astrText, lstrKey) Then Return GetDictonaryText(lstrKey)
            Return astrText
        End Function

        ''' <summary>
        ''' The application environment of the mirror (a CAppEnvironment of the host).
        ''' </summary>
        Public ReadOnly Property Environment() As Object
            Get
                Return m_Server.Environment
            End Get
        End Property

        Public ReadOnly Property EventLog() As Global.ICS.Libraries.EventLog.IEventLog
            Get
                Return m_Server.EventLog
            End Get
        End Property

        Public ReadOnly Property CallContext() As Global.MIDETRA.DTM.Model.DataModel.CCallContext = New Global.MIDETRA.DTM.Model.DataModel.CCallContext()

        ''' <summary>
        ''' The mirror keeps the parameter history itself.
        ''' </summary>
        Public ReadOnly Property ParamHistory() As Global.ICS.Libraries.ProcessModel.IProcessHistory
            Get
                Return Me
            End Get
        End Property

        Public ReadOnly Property UserLevel() As Integer
            Get
                Return m_nUserLevel
            End Get
        End Property

        ''' <summary>
        ''' The roles rank from User (level 0) up to Administrator.
        ''' </summary>
        Public Sub SetUserLevelFromUserRole(ByVal aUserRole As Global.MIDETRA.DTM.GUI.Interface.UserRoleStates)
            m_nUserLevel = CInt(aUserRole)
        End Sub

        Public Property SuppressValidation() As Boolean

        ''' <summary>
        ''' The instance's system tag and device name, as SetInstanceInfo keeps them.
        ''' </summary>
        Public ReadOnly Property SystemTag() As String
            Get
                Return m_strSystemTag
            End Get
        End Property

        Public ReadOnly Property DeviceName() As String
            Get
                Return m_strDeviceName
            End Get
        End Property

        ''' <summary>
        ''' Keeps the instance's system tag and device name.
        ''' </summary>
        Public Sub SetInstanceInfo(ByVal astrSystemTag As String, ByVal astrDeviceName As String)
            m_strSystemTag = astrSystemTag
            m_strDeviceName = astrDeviceName
        End Sub

        Protected Overridable Sub SetLogErrorMode(ByVal nLoggingMode As Integer)
            Throw New NotImplementedException()
        End Sub

#End Region

#Region " Texts "

        ''' <summary>
        ''' The text of the key in the server's current language (see CTransServer.GetLanguageText).
        ''' </summary>
        Public Function GetDictonaryText(ByVal astrKey As String) As String
            Return m_Server.GetLanguageText(astrKey)
        End Function

        ''' <summary>
        ''' The texts of a multi-text key from the given dictionary, one per line; empty when the
        ''' dictionary does not hold it.
        ''' </summary>
        Public Shared Function GetAllDictonaryText(ByVal aDictionary As Global.ICS.Libraries.Core.CLanguageTable, ByVal astrKey As String) As String
            Dim lTexts As System.Collections.Generic.List(Of String) = Nothing
            If aDictionary IsNot Nothing Then lTexts = aDictionary.GetTexts(astrKey)
            If lTexts Is Nothing Then Return String.Empty
            Return String.Join(System.Environment.NewLine, lTexts.ToArray())
        End Function

#End Region

#Region " Blocks, parameters, groups and tables "

        Public ReadOnly Property Blocks() As System.Collections.Generic.List(Of Global.ICS.Libraries.ProcessModel.CProcessBlock)
            Get
                Return m_Blocks
            End Get
        End Property

        ''' <summary>
        ''' The parameter by its full name "Block.Name"; Nothing when there is none.
        ''' </summary>
        Public Function GetParameter(ByVal astrName As String) As Global.MIDETRA.DTM.Model.DataModel.CParameter
            Dim lParameter As Global.MIDETRA.DTM.Model.DataModel.CParameter = Nothing
            If astrName IsNot Nothing Then m_Parameters.TryGetValue(astrName, lParameter)
            Return lParameter
        End Function

        ''' <summary>
        ''' The parameters of the list's ids ("Block.Name"); an id of no parameter is left out.
        ''' </summary>
        Public Function GetParameters(ByVal aTransIdList As Global.ICS.Libraries.ProcessModel.CProcessTransIdList) As Global.ICS.Libraries.ProcessModel.CProcessTagList
            Dim lTags As New Global.ICS.Libraries.ProcessModel.CProcessTagList
            For Each lstrName As String In aTransIdList.Names
                If m_Parameters.ContainsKey(lstrName) Then lTags.Add(m_Parameters(lstrName))
            Next
            Return lTags
        End Function

        ''' <summary>
        ''' True when a parameter of the _MAINPARAMETER block refers to the parameter of that name
        ''' by its IDName.
        ''' </summary>
        Public Function IsReferencedMainParameter(ByVal astrName As String) As Boolean
            For Each lDesc As System.Xml.XmlElement In m_Database.Document.SelectNodes("/DataModel/Blocks/Block[@Name='_MAINPARAMETER']/Parameter")
                If lDesc.GetAttribute("IDName") = astrName Then Return True
            Next
            Return False
        End Function

        ''' <summary>
        ''' The block parameters that the condition selects, in the description's order.
        ''' </summary>
        Public Function SelectParameters(ByVal aCondition As Global.ICS.Libraries.ProcessModel.IProcessObjectSelectCondition) As Global.ICS.Libraries.ProcessModel.CProcessTagList
            Return SelectTags(aCondition, Nothing)
        End Function

        ''' <summary>
        ''' Like SelectParameters, narrowed to the parameters that a Read command of the
        ''' description receives, i.e. that can be read from the device.
        ''' </summary>
        Public Function SelectReadableParameters(ByVal aCondition As Global.ICS.Libraries.ProcessModel.IProcessObjectSelectCondition) As Global.ICS.Libraries.ProcessModel.CProcessTagList
            Dim lReadable As New System.Collections.Generic.HashSet(Of String)
            For Each lParameter As System.Xml.XmlElement In m_Database.Document.SelectNodes("/DataModel/Commands/Command[@Access='Read']/Response/Parameter")
                lReadable.Add(lParameter.GetAttribute("Name"))
            Next
            Return SelectTags(aCondition, lReadable)
        End Function

        ''' <summary>
        ''' aNames (when given) holds the "Block.Name" of the parameters that may be selected.
        ''' </summary>
        Private Function SelectTags(ByVal aCondition As Global.ICS.Libraries.ProcessModel.IProcessObjectSelectCondition, ByVal aNames As System.Collections.Generic.HashSet(Of String)) As Global.ICS.Libraries.ProcessModel.CProcessTagList
            Dim lTags As New Global.ICS.Libraries.ProcessModel.CProcessTagList
            For Each lBlock As Global.MIDETRA.DTM.Model.DataModel.CBlock In m_Blocks
                For lIndex As Integer = 0 To lBlock.Tags.Count - 1
                    Dim lParameter As Global.MIDETRA.DTM.Model.DataModel.CParameter = CType(lBlock.Tags(lIndex), Global.MIDETRA.DTM.Model.DataModel.CParameter)
                    If aCondition.IsSelected(lParameter) AndAlso (aNames Is Nothing OrElse aNames.Contains(lBlock.Name & "." & lParameter.Name)) Then lTags.Add(lParameter)
                Next
            Next
            Return lTags
        End Function

        ''' <summary>
        ''' Both comparisons, with the offline data and with the device, take the parameters saved
        ''' with the data set (not NonPersistent).
        ''' </summary>
        Public Function GetCompareCondition(ByVal aCompare As Global.MIDETRA.DTM.Model.DataModel.CParameter.eCompare) As Global.ICS.Libraries.ProcessModel.IProcessObjectSelectCondition
            Return New Global.MIDETRA.DTM.Model.DataModel.CParameterCondition(Function(aParameter As Global.MIDETRA.DTM.Model.DataModel.CParameter) Not aParameter.IsNonPersistent)
        End Function

        ''' <summary>
        ''' The group by its Id; Nothing when there is none.
        ''' </summary>
        Public Function GetGroup(ByVal astrGroupId As String) As Global.MIDETRA.DTM.Model.DataModel.CGroup
            Dim lGroup As Global.MIDETRA.DTM.Model.DataModel.CGroup = Nothing
            If astrGroupId IsNot Nothing Then m_Groups.TryGetValue(astrGroupId, lGroup)
            Return lGroup
        End Function

        Public Function GetRootGroup() As Global.MIDETRA.DTM.Model.DataModel.CGroup
            Return m_RootGroup
        End Function

        ''' <summary>
        ''' The main table that the version's _MAIN column names; Nothing when there is none.
        ''' </summary>
        Public ReadOnly Property MainDependTable() As Global.MIDETRA.DTM.Model.DataModel.CMainDependTable
            Get
                If m_Database Is Nothing Then Return Nothing
                Dim lVersion As Global.MIDETRA.DTM.Model.DataModel.CTrovisVersionTable = m_Database.Database.GetThisVersionTable()
                Dim lstrName As String = Nothing
                If lVersion Is Nothing OrElse Not lVersion.GetVersionString("_MAIN", lstrName) Then Return Nothing
                Dim lTable As New Global.MIDETRA.DTM.Model.DataModel.CMainDependTable(Me)
                If Not lTable.TryOpen(m_Database, lstrName) Then Return Nothing
                Return lTable
            End Get
        End Property

        ''' <summary>
        ''' The description's _SDC table; Nothing when it has none.
        ''' </summary>
        Public ReadOnly Property SDCDependTable() As Global.MIDETRA.DTM.Model.DataModel.CSDCDependTable
            Get
                Dim lTable As New Global.MIDETRA.DTM.Model.DataModel.CSDCDependTable
                If m_Database Is Nothing OrElse Not lTable.TryOpen(m_Database, "_SDC") Then Return Nothing
                Return lTable
            End Get
        End Property

        ''' <summary>
        ''' The parameter that only a command carries, by "Command.Name"; Nothing when there is none.
        ''' </summary>
        Friend Function GetComParameter(ByVal astrName As String) As Global.MIDETRA.DTM.Model.DataModel.CParameter
            Dim lParameter As Global.MIDETRA.DTM.Model.DataModel.CParameter = Nothing
            m_ComParameters.TryGetValue(astrName, lParameter)
            Return lParameter
        End Function

        ''' <summary>
        ''' The full names ("Block.Name") of all parameters.
        ''' </summary>
        Friend ReadOnly Property ParameterNames() As System.Collections.Generic.IEnumerable(Of String)
            Get
                Return m_Parameters.Keys
            End Get
        End Property

        ''' <summary>
        ''' The description's commands.
        ''' </summary>
        Friend ReadOnly Property Commands() As System.Xml.XmlNodeList
            Get
                Return m_Database.Document.SelectNodes("/DataModel/Commands/Command")
            End Get
        End Property

        ''' <summary>
        ''' Brings the mirrors of the running sub-servers in line after a wholesale change (a load):
        ''' each of their parameters takes this mirror's value and modified flag, with abForce also
        ''' one that a client of the sub-server has modified; abNotify processes their triggers.
        ''' </summary>
        Public Sub Synchronize(ByVal abForce As Boolean, ByVal abNotify As Boolean)
            For Each lSubServer As CTransServer In m_Server.GetSubServers()
                Dim lMirror As CMirror = CType(lSubServer.Mirror, CMirror)
                For Each lEntry As System.Collections.Generic.KeyValuePair(Of String, Global.MIDETRA.DTM.Model.DataModel.CParameter) In m_Parameters
                    Dim lParameter As Global.MIDETRA.DTM.Model.DataModel.CParameter = lMirror.GetParameter(lEntry.Key)
                    If lParameter Is Nothing OrElse (lParameter.m_bModified AndAlso Not abForce) Then Continue For
                    lParameter.m_Value = lEntry.Value.m_Value
                    lParameter.m_bModified = lEntry.Value.m_bModified
                    If abNotify Then lMirror.OnParameterChanged(lParameter)
                Next
            Next
        End Sub

        ''' <summary>
        ''' Waits until the tags' references are resolved; Load resolves them (parameters by
        ''' "Block.Name"), so nothing is pending.
        ''' </summary>
        Public Sub ResolveTagsWait()
        End Sub

        ''' <summary>
        ''' True when a parameter holds a modified value that the last validation found invalid.
        ''' </summary>
        Public Function IsInvalidModified(ByVal abCheckAll As Boolean) As Boolean
            For Each lParameter As Global.MIDETRA.DTM.Model.DataModel.CParameter In m_Parameters.Values
                If lParameter.IsInvalidModified Then Return True
            Next
            Return False
        End Function

        ''' <summary>
        ''' Validates every parameter (CTransServer.DoGlobalValidate).
        ''' </summary>
        Friend Sub ValidateAll()
            For Each lParameter As Global.MIDETRA.DTM.Model.DataModel.CParameter In m_Parameters.Values
                lParameter.Validate()
            Next
        End Sub

        ''' <summary>
        ''' A parameter's value changed: the server processes its update triggers, then the
        ''' triggers registered for a group that holds the parameter are processed.
        ''' </summary>
        Friend Sub OnParameterChanged(ByVal aParameter As Global.MIDETRA.DTM.Model.DataModel.CParameter)
            m_Server.ProcessGlobalUpdates()
            For Each lEntry As System.Tuple(Of String, Global.ICS.Libraries.ProcessModel.CProcessTrigger) In m_GroupTriggers.ToArray()
                Dim lGroup As Global.MIDETRA.DTM.Model.DataModel.CGroup = GetGroup(lEntry.Item1)
                Dim lParameters As Global.ICS.Libraries.ProcessModel.CProcessTagList = lGroup.GetParameterList(False)
                For lIndex As Integer = 0 To lParameters.Count - 1
                    If lParameters(lIndex) Is aParameter Then lEntry.Item2.DoProcess()
                Next
            Next
        End Sub

        ''' <summary>
        ''' The device status the mirror holds: the values of the device status parameters (state
        ''' "D") bitwise or-ed; one without a value adds nothing.
        ''' </summary>
        Public Function GetDeviceDiagnosisState() As Integer
            Dim lnState As Integer = 0
            Dim lStatus As Global.ICS.Libraries.ProcessModel.CProcessTagList = SelectParameters(Global.MIDETRA.DTM.Model.DataModel.CParameter.GetStateCondition("D", String.Empty))
            For lIndex As Integer = 0 To lStatus.Count - 1
                Dim lValue As Object = Nothing
                If CType(lStatus(lIndex), Global.MIDETRA.DTM.Model.DataModel.CParameter).GetValue(lValue) Then lnState = lnState Or System.Convert.ToInt32(lValue)
            Next
            Return lnState
        End Function

#End Region

#Region " History "

        Public Sub RestoreFromHistory(ByVal aOriginator As Global.ICS.Libraries.ProcessModel.IHistoryLinkOriginator)
            RestoreHistory(aOriginator)
        End Sub

#End Region

#Region " Registration "

        ''' <summary>
        ''' The triggers registered per group id: those processed when a parameter of the group
        ''' changes (RegisterGroup) and those of the group's controlling clients (RegisterControling).
        ''' </summary>
        Private ReadOnly m_GroupTriggers As New System.Collections.Generic.List(Of System.Tuple(Of String, Global.ICS.Libraries.ProcessModel.CProcessTrigger))
        Private ReadOnly m_Controlling As New System.Collections.Generic.List(Of System.Tuple(Of String, Global.ICS.Libraries.ProcessModel.CProcessTrigger))

        Public Function RegisterControling(ByVal anContext As Global.MIDETRA.DTM.Model.DataModel.CParameter.eControlingContext, ByVal astrGroupId As String, ByVal aTrigger As Global.ICS.Libraries.ProcessModel.CProcessTrigger) As Boolean
            Return AddTrigger(m_Controlling, astrGroupId, aTrigger)
        End Function

        Public Function DeregisterControling(ByVal anContext As Global.MIDETRA.DTM.Model.DataModel.CParameter.eControlingContext, ByVal astrGroupId As String, ByVal aTrigger As Global.ICS.Libraries.ProcessModel.CProcessTrigger) As Boolean
            Return m_Controlling.RemoveAll(Function(aEntry) aEntry.Item1 = astrGroupId AndAlso aEntry.Item2.Id = aTrigger.Id) > 0
        End Function

        ''' <summary>
        ''' With abNotify the trigger is processed at once; False for an unknown group.
        ''' </summary>
        Public Function RegisterGroup(ByVal astrGroupId As String, ByVal astrAspect As String, ByVal aTrigger As Global.ICS.Libraries.ProcessModel.CProcessTrigger, ByVal abNotify As Boolean) As Boolean
            If Not AddTrigger(m_GroupTriggers, astrGroupId, aTrigger) Then Return False
            If abNotify Then aTrigger.DoProcess()
            Return True
        End Function

        Public Function DeregisterGroup(ByVal astrGroupId As String, ByVal astrAspect As String, ByVal aTrigger As Global.ICS.Libraries.ProcessModel.CProcessTrigger, ByVal abNotify As Boolean) As Boolean
            Return m_GroupTriggers.RemoveAll(Function(aEntry) aEntry.Item1 = astrGroupId AndAlso aEntry.Item2.Id = aTrigger.Id) > 0
        End Function

        Private Function AddTrigger(ByVal aList As System.Collections.Generic.List(Of System.Tuple(Of String, Global.ICS.Libraries.ProcessModel.CProcessTrigger)), ByVal astrGroupId As String, ByVal aTrigger As Global.ICS.Libraries.ProcessModel.CProcessTrigger) As Boolean
            If GetGroup(astrGroupId) Is Nothing Then Return False
            aList.Add(System.Tuple.Create(astrGroupId, aTrigger))
            Return True
        End Function

#End Region

#Region " Transactions "

        ''' <summary>
        ''' Reads the group's parameters (with abReadChildren also its child groups') from the
        ''' device when CheckGroupReadCondition allows it; DoneReadGroup hears of the end.
        ''' </summary>
        Public Function ReadGroup(ByVal astrClient As String, ByVal aGroup As Global.MIDETRA.DTM.Model.DataModel.CGroup, ByVal abReadChildren As Boolean, ByVal aProgress As Global.MIDETRA.DTM.Model.DataModel.CCommunicationProgress) As Boolean
            Dim lClient As CTransGroup = NewGroupClient(astrClient, False, Nothing)
            If Not CheckGroupReadCondition(aGroup, abReadChildren, CType(lClient.m_Order.Progress, Global.MIDETRA.DTM.Model.DataModel.CCommunicationProgress)) Then Return False
            Return StartTransaction(lClient, aGroup.GetParameterList(abReadChildren))
        End Function

        ''' <summary>
        ''' Writes the group's parameters into the device when CheckGroupWriteCondition allows
        ''' it; DoneWriteGroup hears of the end.
        ''' </summary>
        Public Function WriteGroup(ByVal astrClient As String, ByVal aGroup As Global.MIDETRA.DTM.Model.DataModel.CGroup, ByVal abWriteChildren As Boolean, ByVal aProgress As Global.MIDETRA.DTM.Model.DataModel.CCommunicationProgress) As Boolean
            Dim lClient As CTransGroup = NewGroupClient(astrClient, True, Nothing)
            If Not CheckGroupWriteCondition(aGroup, abWriteChildren, CType(lClient.m_Order.Progress, Global.MIDETRA.DTM.Model.DataModel.CCommunicationProgress)) Then Return False
            Return StartTransaction(lClient, aGroup.GetParameterList(abWriteChildren))
        End Function

        ''' <summary>
        ''' A group read or write client of a GUI (an online function's order); with aJob a read of that cyclic job.
        ''' </summary>
        Private Function NewGroupClient(ByVal astrClient As String, ByVal abWrite As Boolean, ByVal aJob As CTransGroup.CJob) As CTransGroup
            Dim lOrder As New Global.MIDETRA.DTM.Model.DataModel.COrder(abWrite, False, astrClient)
            lOrder.m_Action = Global.MIDETRA.DTM.Model.DataModel.CCallContext.eAction.OnLineFunctionStart
            Dim lClient As New CTransGroup With {.m_strInvokeId = astrClient, .m_Order = lOrder, .m_Job = aJob}
            CType(lOrder.Progress, Global.MIDETRA.DTM.Model.DataModel.CCommunicationProgress).m_IsCyclic = lClient.IsCyclic
            If abWrite Then lClient.m_Done = AddressOf DoneWriteGroup Else lClient.m_Done = AddressOf DoneCyclicRead
            Return lClient
        End Function

        ''' <summary>
        ''' The cyclic jobs by their client.
        ''' </summary>
        Private ReadOnly m_Jobs As New System.Collections.Generic.Dictionary(Of String, CTransGroup.CJob)

        ''' <summary>
        ''' Reads the group now and again every anMilliseconds after each read ended, until
        ''' StopReadGroupCyclic; False while the client has a job or when the first read does not start.
        ''' </summary>
        Public Function StartReadGroupCyclic(ByVal astrClient As String, ByVal aGroup As Global.MIDETRA.DTM.Model.DataModel.CGroup, ByVal abReadChildren As Boolean, ByVal abNotify As Boolean, ByVal anMilliseconds As Integer) As Boolean
            If m_Jobs.ContainsKey(astrClient) Then Return False
            Dim lJob As New CTransGroup.CJob With {.m_Group = aGroup, .m_bChildren = abReadChildren, .m_nPeriod = anMilliseconds}
            If Not StartTransaction(NewGroupClient(astrClient, False, lJob), aGroup.GetParameterList(abReadChildren)) Then Return False
            m_Jobs(astrClient) = lJob
            Return True
        End Function

        ''' <summary>
        ''' A group read ended: DoneReadGroup hears of it; a cyclic job not stopped reads again after its period.
        ''' </summary>
        Private Function DoneCyclicRead(ByVal aClient As CTransClient, ByVal aOrder As Global.ICS.Libraries.ProcessModel.CProcessOrder) As Boolean
            DoneCyclicRead = DoneReadGroup(aClient, aOrder)
            Dim lJob As CTransGroup.CJob = CType(aClient, CTransGroup).m_Job
            If lJob Is Nothing OrElse lJob.m_bStopped Then Return DoneCyclicRead
            lJob.m_Timer = New System.Threading.Timer(Sub(aState) If Not lJob.m_bStopped Then StartTransaction(NewGroupClient(aClient.InvokeId, False, lJob), lJob.m_Group.GetParameterList(lJob.m_bChildren)), Nothing, lJob.m_nPeriod, System.Threading.Timeout.Infinite)
        End Function

        ''' <summary>
        ''' Stops the client's cyclic job (a read that runs still ends): True once a running job
        ''' is stopped, False when the client has none to stop.
        ''' </summary>
        Public Function StopReadGroupCyclic(ByVal astrClient As String, ByVal abNotify As Boolean) As Boolean
            Dim lJob As CTransGroup.CJob = Nothing
            If Not m_Jobs.TryGetValue(astrClient, lJob) Then Return False
            m_Jobs.Remove(astrClient)
            lJob.m_bStopped = True
            If lJob.m_Timer IsNot Nothing Then lJob.m_Timer.Dispose()
            Return True
        End Function

        ''' <summary>
        ''' Stops the cyclic jobs of every client.
        ''' </summary>
        Friend Sub StopAllReadGroupCyclic()
            For Each lstrClient As String In New System.Collections.Generic.List(Of String)(m_Jobs.Keys)
                StopReadGroupCyclic(lstrClient, False)
            Next
        End Sub

        ''' <summary>
        ''' Writes the parameter of that name (a GUI's action) into the device; False for no such parameter.
        ''' </summary>
        Public Function WriteParameter(ByVal astrClient As String, ByVal astrName As String) As Boolean
            Dim lList As Global.ICS.Libraries.ProcessModel.CProcessTagList = SelectParameters(New Global.MIDETRA.DTM.Model.DataModel.CParameterCondition(Function(aParameter) aParameter.Name = astrName))
            If lList.Count = 0 Then Return False
            Dim lClient As CTransGroup = NewGroupClient(astrClient, True, Nothing)
            lClient.m_Done = Nothing
            Return StartTransaction(lClient, lList)
        End Function

        ''' <summary>
        ''' Reads the listed parameters from the device; DoneReadParamList hears of the end.
        ''' </summary>
        Public Function ReadParamList(ByVal astrClient As String, ByVal aParamList As Global.ICS.Libraries.ProcessModel.CProcessTagList) As Boolean
            Return StartTransaction(NewClient(astrClient, False, AddressOf DoneReadParamList), aParamList)
        End Function

        ''' <summary>
        ''' Writes the listed parameters into the device when IsParamListWriteable allows it;
        ''' DoneWriteParamList hears of the end.
        ''' </summary>
        Public Function WriteParamList(ByVal astrClient As String, ByVal aParamList As Global.ICS.Libraries.ProcessModel.CProcessTagList) As Boolean
            Dim lClient As CTransClient = NewClient(astrClient, True, AddressOf DoneWriteParamList)
            If Not IsParamListWriteable(aParamList, CType(lClient.m_Order.Progress, Global.MIDETRA.DTM.Model.DataModel.CCommunicationProgress)) Then Return False
            Return StartTransaction(lClient, aParamList)
        End Function

        ''' <summary>
        ''' Reads the parameters of the device status (state "D") from the device.
        ''' </summary>
        Public Function DoOnlineDiagnosis(ByVal astrClient As String) As Boolean
            Return StartTransaction(NewClient(astrClient, False, Nothing), SelectParameters(Global.MIDETRA.DTM.Model.DataModel.CParameter.GetStateCondition("D", String.Empty)))
        End Function

        ''' <summary>
        ''' A client of a partial read or write order made for the frame (OnLineFunctionStart).
        ''' </summary>
        Private Function NewClient(ByVal astrClient As String, ByVal abWrite As Boolean, ByVal aDone As System.Func(Of CTransClient, Global.ICS.Libraries.ProcessModel.CProcessOrder, Boolean)) As CTransClient
            Dim lOrder As New Global.MIDETRA.DTM.Model.DataModel.COrder(abWrite, False, astrClient)
            lOrder.m_Action = Global.MIDETRA.DTM.Model.DataModel.CCallContext.eAction.OnLineFunctionStart
            Return New CTransClient With {.m_strInvokeId = astrClient, .m_Order = lOrder, .m_Done = aDone}
        End Function

        ''' <summary>
        ''' The transactions that run, one per client.
        ''' </summary>
        Private ReadOnly m_Clients As New System.Collections.Generic.List(Of CTransClient)

        ''' <summary>
        ''' Runs the client's order on the listed parameters through the server
        ''' (CTransServer.DoTransaction); False while the client has a transaction running or
        ''' when it does not start.
        ''' </summary>
        Friend Function StartTransaction(ByVal aClient As CTransClient, ByVal aParamList As Global.ICS.Libraries.ProcessModel.CProcessTagList) As Boolean
            If m_Clients.Exists(Function(aRunning) aRunning.InvokeId = aClient.InvokeId) Then Return False
            Dim lNames As New System.Collections.Generic.List(Of String)
            For lIndex As Integer = 0 To aParamList.Count - 1
                lNames.Add(CType(aParamList(lIndex).TransId, Global.ICS.Libraries.ProcessModel.CProcessTagName).FullName)
            Next
            m_Clients.Add(aClient)
            If m_Server.DoTransaction(aClient.m_Order, lNames) Then Return True
            m_Clients.Remove(aClient)
            Return False
        End Function

        ''' <summary>
        ''' The order's transaction ended: its client's Done... function hears of it.
        ''' </summary>
        Friend Sub OnTransactionDone(ByVal aOrder As Global.MIDETRA.DTM.Model.DataModel.COrder)
            Dim lClient As CTransClient = m_Clients.Find(Function(aRunning) aRunning.m_Order Is aOrder)
            If lClient Is Nothing Then Return
            m_Clients.Remove(lClient)
            If lClient.m_Done IsNot Nothing Then lClient.m_Done(lClient, aOrder)
        End Sub

        ''' <summary>
        ''' Cancels the client's running transaction; False when it has none.
        ''' </summary>
        Public Function CancelTransaction(ByVal astrClient As String) As Boolean
            Dim lClient As CTransClient = m_Clients.Find(Function(aRunning) aRunning.InvokeId = astrClient)
            Return lClient IsNot Nothing AndAlso m_Server.CancelTransaction(lClient.m_Order)
        End Function

        Protected Overridable Function CheckGroupReadCondition(ByVal aGroup As Global.MIDETRA.DTM.Model.DataModel.CGroup, ByVal abReadChildren As Boolean, ByVal aProgress As Global.MIDETRA.DTM.Model.DataModel.CCommunicationProgress) As Boolean
            Return True
        End Function

        Protected Overridable Function CheckGroupWriteCondition(ByVal aGroup As Global.MIDETRA.DTM.Model.DataModel.CGroup, ByVal abWriteChildren As Boolean, ByVal aProgress As Global.MIDETRA.DTM.Model.DataModel.CCommunicationProgress) As Boolean
            Return True
        End Function

        ''' <summary>
        ''' False when a listed parameter holds a modified value that the last validation found invalid.
        ''' </summary>
        Protected Overridable Function IsParamListWriteable(ByVal aParamList As Global.ICS.Libraries.ProcessModel.CProcessTagList, ByVal aProgress As Global.MIDETRA.DTM.Model.DataModel.CCommunicationProgress) As Boolean
            For lIndex As Integer = 0 To aParamList.Count - 1
                If CType(aParamList(lIndex), Global.MIDETRA.DTM.Model.DataModel.CParameter).IsInvalidModified Then Return False
            Next
            Return True
        End Function

        Protected Overridable Function DoneReadGroup(ByVal aTransClient As CTransClient, ByVal aOrder As Global.ICS.Libraries.ProcessModel.CProcessOrder) As Boolean
            Return True
        End Function

        Protected Overridable Function DoneReadParamList(ByVal aTransClient As CTransClient, ByVal aOrder As Global.ICS.Libraries.ProcessModel.CProcessOrder) As Boolean
            Return True
        End Function

        Protected Overridable Function DoneWriteGroup(ByVal aTransClient As CTransClient, ByVal aOrder As Global.ICS.Libraries.ProcessModel.CProcessOrder) As Boolean
            Return True
        End Function

        Protected Overridable Function DoneWriteParamList(ByVal aTransClient As CTransClient, ByVal aOrder As Global.ICS.Libraries.ProcessModel.CProcessOrder) As Boolean
            Return True
        End Function

        ''' <summary>
        ''' A client sets the parameter's value (CParameter.SetValueModified): the value before it
        ''' goes into the client's history, then the value is set and the parameter is modified;
        ''' False when the value is not taken.
        ''' </summary>
        Protected Overridable Function IParameterNotify_SetValue(ByVal astrClient As String, ByVal aParameter As Global.MIDETRA.DTM.Model.DataModel.CParameter, ByVal aValue As Global.ICS.Libraries.ProcessModel.CProcessValue, ByVal abForced As Boolean) As Boolean
            RecordHistory(astrClient, aParameter)
            If Not aParameter.SetValue(aValue, abForced) Then Return False
            aParameter.m_bModified = True
            Return True
        End Function

        Friend Function NotifySetValue(ByVal astrClient As String, ByVal aParameter As Global.MIDETRA.DTM.Model.DataModel.CParameter, ByVal aValue As Global.ICS.Libraries.ProcessModel.CProcessValue) As Boolean
            Return IParameterNotify_SetValue(astrClient, aParameter, aValue, False)
        End Function

#End Region

    End Class

End Namespace
