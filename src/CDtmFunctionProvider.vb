' Builds the FDT function menu of a DTM from its data mirror and supplies device identification,
' device version and language data for the FDT runtime. GetDtmFunctions first checks for a current
' version. CreateFunctionInfo then reads the user level, documents label and default function from
' the mirror. It walks the group tree from the root, where TraverseGroups and TraverseChildren
' call each other to turn groups that carry an FDT function type into function items.
' CDtmInfoProvider answers the IRTDtmInformation queries: it builds its device ident, device
' version and language results on the first request and keeps them for later calls, while the DTM
' info is built once in its constructor.
Option Strict
Option Explicit

Imports MIDETRA.DTM.FDT.Runtime
Imports ICS.Libraries.ProcessModel
Imports MIDETRA.DTM.Model.DataModel

''' <summary>
''' Provides the DTM functions
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Friend Class CDtmFunctionProvider
    '===========================================================================================================
    '===========================================================================================================
    '===========================================================================================================
    'members set by constructor
    Private m_DataServer As CDtmServer
    'end of members set by constructor
    '===========================================================================================================
    '===========================================================================================================

    '===========================================================================================================
    '===========================================================================================================
    '===========================================================================================================
    'members not set by constructor
    Private m_UserLevel As Integer
    'end of members not set by constructor
    '===========================================================================================================
    '===========================================================================================================
    '===========================================================================================================

    '-----------------------------------------------------------------------------------------------------------
    '-----------------------------------------------------------------------------------------------------------
    'constructor-starter function 
    '-----------------------------------------------------------------------------------------------------------
    '-----------------------------------------------------------------------------------------------------------
    Public Sub New(ByVal aDataServer As CDtmServer)
        MyBase.New()

        ' Every method dereferences m_DataServer without a check, so a missing server is rejected
        ' here at construction.
        If aDataServer Is Nothing Then _
            Throw New ArgumentNullException("aDataServer")

        '-------------------------------------------------------------------------
        '-------------------------------------------------------------------------
        'initialize members set by constructor
        m_DataServer = aDataServer
        'end of initialize members set by constructor
        '-------------------------------------------------------------------------


        '-------------------------------------------------------------------------
        '-------------------------------------------------------------------------
        'initialize members not set by constructor
        m_UserLevel = 0
        '-------------------------------------------------------------------------
    End Sub 'new

    ''' <summary>
    ''' Maps the stored state text to the runtime enum: "0" gives Inactive, "1" Active and "2"
    ''' Completed. An empty string and any other text, such as "3", fall back to Undefined instead
    ''' of failing.
    ''' </summary>
    Private Shared Function DecodeDtmFunctionState(ByVal astrFunctionState As String) As CRTDtmFunctionInfo.DtmFunctionState
        Select Case astrFunctionState
            Case "" : Return CRTDtmFunctionInfo.DtmFunctionState.Undefined
            Case "0" : Return CRTDtmFunctionInfo.DtmFunctionState.Inactive
            Case "1" : Return CRTDtmFunctionInfo.DtmFunctionState.Active
            Case "2" : Return CRTDtmFunctionInfo.DtmFunctionState.Completed
            Case Else : Return CRTDtmFunctionInfo.DtmFunctionState.Undefined
        End Select
    End Function 'DecodeDtmFunctionState

    ''' <summary>
    ''' Hands each child to TraverseGroups with the same list, so the children land in whatever list
    ''' the caller supplied: the enclosing list for plain groups, or a submenu's own list. Children
    ''' go through DirectCast, so each must be a CDtmGroup or Nothing, and Nothing children are
    ''' skipped.
    ''' </summary>
    Private Sub TraverseChildren(ByVal aGrp As CDtmGroup, ByVal aFunctionInfos As ArrayList)
        For i As Integer = 0 To aGrp.ChildCount - 1
            Dim lChildGrp As CDtmGroup = DirectCast(aGrp.GetChild(i), CDtmGroup)
            If lChildGrp IsNot Nothing Then _
                TraverseGroups(lChildGrp, aFunctionInfos)
        Next i
    End Sub 'TraverseChildren

    ''' <summary>
    ''' Turns one group into at most one function item and then recurses into its children. A group
    ''' with no FDT function type adds nothing itself, so its children are flattened into the
    ''' caller's list. Function types other than GUIControl, InvokeFunction and Submenu also add no
    ''' item, but their children are still walked into the caller's list. Visibility and
    ''' printability are judged against m_UserLevel, so CreateFunctionInfo must set that level
    ''' before the walk starts.
    ''' </summary>
    Private Sub TraverseGroups(ByVal aGrp As CDtmGroup, ByVal aFunctionInfos As ArrayList)
        ' Stays Nothing unless this group is a Submenu, and its value decides below whether the
        ' children get a list of their own.
        Dim lFunctionGrp As CRTDtmFunctionInfo.CFunctionGroup = Nothing

        Dim lstrFunctionType As String = aGrp.GetFdtFunctionType()
        If lstrFunctionType <> "" Then
            Dim lstrAppID As String = aGrp.GetFdtApplicationId()
            Dim lstrState As String = aGrp.GetDtmFunctionState()

            '---------------------------------------------------------------------------------------------------
            'init function name
            '---------------------------------------------------------------------------------------------------
            Dim lstrName As String = aGrp.Name
            ' A named group keeps its name, replaced by the text reference when the language table
            ' recognises it as one. An unnamed group gets a name built from its application id and
            ' group id, so application id "A" with group id 7 gives "A_7".
            If Not lstrName = "" Then

                Dim lstrTextRef As String = String.Empty
                If CTrovisLanguageTable.IsTextRef(lstrName, lstrTextRef) Then
                    lstrName = lstrTextRef
                End If 'if name is textref

            Else 'no name specified, generate one
                lstrName = lstrAppID & "_" & aGrp.Id
            End If 'no name specified, generate one

            '---------------------------------------------------------------------------------------------------
            'set/verify generic function info values
            '---------------------------------------------------------------------------------------------------
            Dim lFunctionItem As CRTDtmFunctionInfo.CFunctionItem = Nothing
            ' lInvokeFunctionItem is set only for GUIControl and InvokeFunction, since a
            ' CUIFunctionItem is also a CInvokeFunctionItem. lFunctionItem is set for all three
            ' supported types, and it is the value that gets added to the list.
            Dim lInvokeFunctionItem As CRTDtmFunctionInfo.CInvokeFunctionItem = Nothing
            Select Case lstrFunctionType
                Case "GUIControl"
                    Dim lGUIFunctionItem As New CRTDtmFunctionInfo.CUIFunctionItem
                    ' Printability uses the same user level as the visibility check below.
                    lGUIFunctionItem.Printable = aGrp.IsPrintable(m_UserLevel)

                    lInvokeFunctionItem = lGUIFunctionItem
                    lFunctionItem = lGUIFunctionItem
                Case "InvokeFunction"
                    lInvokeFunctionItem = New CRTDtmFunctionInfo.CInvokeFunctionItem
                    lFunctionItem = lInvokeFunctionItem
                Case "Submenu"
                    lFunctionGrp = New CRTDtmFunctionInfo.CFunctionGroup
                    ' A submenu receives only the resolved name. Application id, state, tree id
                    ' and visibility are filled in for invokable items alone.
                    lFunctionGrp.Name = lstrName
                    lFunctionItem = lFunctionGrp
            End Select 'select FDTType

            '-------------------------------------------------------------------------------------------------------
            'read invoke function info
            '-------------------------------------------------------------------------------------------------------
            If Not (lInvokeFunctionItem Is Nothing) Then
                lInvokeFunctionItem.ApplicationId = CRTFunctionCall.DecodeApplicationID(lstrAppID)
                lInvokeFunctionItem.FunctionState = DecodeDtmFunctionState(lstrState)
                lInvokeFunctionItem.Name = lstrName
                ' The group id goes through CInt, so a non-numeric id raises an exception here,
                ' and nothing in this class catches it.
                lInvokeFunctionItem.TreeId = CInt(aGrp.Id)
                lInvokeFunctionItem.Visible = aGrp.IsVisible(m_UserLevel)
            End If 'functiontype is supported

            '-------------------------------------------------------------------------------------------------------
            'make function item known
            '-------------------------------------------------------------------------------------------------------
            If Not (lFunctionItem Is Nothing) Then    'supported function type
                ' The label takes the group's raw Name, not the resolved or generated lstrName, so
                ' an unnamed group gets an empty label even though its Name was generated.
                lFunctionItem.Label = aGrp.Name
                lFunctionItem.Descriptor = aGrp.HelpID

                ' The item is added before its children are walked. A submenu therefore takes its
                ' place among its siblings first, and the same object receives its Items array
                ' once the recursion below returns.
                aFunctionInfos.Add(lFunctionItem)
            End If 'supported function type

        End If 'real function type

        ' Only a Submenu gets a separate list. Every other group, including one with no function
        ' type, passes the caller's list on, so its children appear at its own level.
        If lFunctionGrp Is Nothing Then 'no sub items
            TraverseChildren(aGrp, aFunctionInfos)
        Else 'traverse childs
            Dim lFunctionItems As New ArrayList
            TraverseChildren(aGrp, lFunctionItems)
            ' ToArray with the element type yields a typed CFunctionItem array, and a submenu with
            ' no qualifying children gets an empty array.
            lFunctionGrp.Items = DirectCast(lFunctionItems.ToArray(GetType(CRTDtmFunctionInfo.CFunctionItem)), CRTDtmFunctionInfo.CFunctionItem())
        End If

    End Sub 'TraverseGroups

    ''' <summary>
    ''' Starts from defaults: no default function (-1), an empty documents label and no items. These
    ''' are returned unchanged when the mirror is missing. With a mirror, m_UserLevel is updated
    ''' before the tree walk, because TraverseGroups filters visibility and printability by it.
    ''' </summary>
    Private Function CreateFunctionInfo() As CRTDtmFunctionInfo
        Dim lDtmFunctionInfo As New CRTDtmFunctionInfo
        lDtmFunctionInfo.DefaultFunctionTreeId = -1
        lDtmFunctionInfo.DocumentsLabel = String.Empty
        lDtmFunctionInfo.Items = New CRTDtmFunctionInfo.CFunctionItem() {}


        Dim lMirror As CDtmMirror = m_DataServer.DtmMirror
        If lMirror IsNot Nothing Then
            '-----------------------------------------------------------------------------------------------------
            'init user level
            '-----------------------------------------------------------------------------------------------------
            m_UserLevel = lMirror.UserLevel

            '-----------------------------------------------------------------------------------------------------
            'init documents name and default function
            '-----------------------------------------------------------------------------------------------------
            Dim lMainDepTable As CMainDependTable = lMirror.MainDependTable
            If lMainDepTable IsNot Nothing Then
                ' The documents label comes from the main dependency table. Without that table the
                ' label stays empty and the default function is not read at all.
                lDtmFunctionInfo.DocumentsLabel = lMainDepTable.GetItem("DTM_DOCUMENTS_LABEL")

                Dim paramDefFunction As CDtmParameter = DirectCast(lMirror.GetParameter("_MAIN.DTM_DEFAULT_FUNCTION"), CDtmParameter)
                ' An absent parameter or an empty value leaves the default tree id at -1.
                If paramDefFunction IsNot Nothing AndAlso CStr(paramDefFunction.Value) <> "" Then
                    Dim nDefaultFunctionTreeId As Integer
                    Dim nConvert As ICS.Libraries.Core.CVariantValue.eConvertValue

                    ' A parse failure does not stop the build. It is only traced, and the default
                    ' tree id stays -1.
                    nConvert = DirectCast(DirectCast(paramDefFunction, CProcessTag).Value, ICS.Libraries.Core.CVariantValue).GetConvertValue(nDefaultFunctionTreeId)
                    If nConvert <> ICS.Libraries.Core.CVariantValue.eConvertValue.Ok Then
                        m_DataServer.DtmServerContext.Tracer.ReportMessage(System.Reflection.MethodBase.GetCurrentMethod, _
                                                                           String.Format("Failed to parse content of field {0} as integer.", "_MAIN.DTM_DEFAULT_FUNCTION"), _
                                                                           String.Empty, _
                                                                           MIDETRA.DTM.Global.Tracing.ITracer.RTSeverity.Warning)
                    Else
                        ' Only a value that converts successfully replaces -1; for example, a
                        ' stored value of 12 sets DefaultFunctionTreeId to 12.
                        lDtmFunctionInfo.DefaultFunctionTreeId = nDefaultFunctionTreeId
                    End If 'default function not an integer 


                End If
            End If 'have maindeptable

            ' Without a root group the info keeps its empty item array. Otherwise the top-level
            ' items come from the recursive walk, where the root itself becomes an item only if it
            ' carries a function type.
            Dim lRootGroup As CDtmGroup = CType(lMirror.GetRootGroup(), CDtmGroup)
            If lRootGroup IsNot Nothing Then
                Dim lFunctionItems As New ArrayList
                TraverseGroups(lRootGroup, lFunctionItems)
                lDtmFunctionInfo.Items = DirectCast(lFunctionItems.ToArray(GetType(CRTDtmFunctionInfo.CFunctionItem)), CRTDtmFunctionInfo.CFunctionItem())
            End If
        End If 'have datamirror

        Return lDtmFunctionInfo
    End Function 'CreateFunctionInfo

    ''' <summary>
    ''' Returns Nothing, not an empty info, while the server has no current version. Each call that
    ''' gets past this check builds a fresh CRTDtmFunctionInfo and re-reads the user level.
    ''' </summary>
    Public Function GetDtmFunctions() As CRTDtmFunctionInfo
        If m_DataServer.CurrentVersion Is Nothing Then Return Nothing

        Return CreateFunctionInfo()
    End Function 'GetDtmFunctions

End Class 'CDtmFunctionProvider

''' <summary>
''' Provider of DTM informations.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Partial Friend Class CDtmInfoProvider
    Implements FDT.Runtime.IRTDtmInformation

    '===========================================================================================================
    '===========================================================================================================
    '===========================================================================================================
    'members set by constructor
    Private m_DataServer As CDtmServer
    'end of members set by constructor
    '===========================================================================================================
    '===========================================================================================================

    '===========================================================================================================
    '===========================================================================================================
    '===========================================================================================================
    'members not set by constructor
    Private m_SpecificDictionary As ICS.Libraries.Core.CLanguageTable
    ''' <summary>
    ''' Keyed by device type Guid. Filled on the first GetDeviceTypeIdentInfo call and kept
    ''' afterwards, even when it ends up empty.
    ''' </summary>
    Private m_DeviceTypeIdentInfos As Hashtable
    ''' <summary>
    ''' Built on the first GetDeviceVersions call, like m_DtmLanguages on the first GetDtmLanguages
    ''' call. m_DtmInfo is the exception: it is filled in the constructor.
    ''' </summary>
    Private m_DeviceVersionInfo() As FDT.Runtime.RTDeviceVersionInfo
    Private m_DtmInfo As FDT.Runtime.RTDtmInfo
    Private m_DtmLanguages() As Integer
    'end of members not set by constructor
    '===========================================================================================================
    '===========================================================================================================

    Private Function GetDeviceTypeIdentInfo(ByVal deviceTypeGuid As System.Guid) As FDT.Runtime.RTDeviceTypeIdentInfo Implements FDT.Runtime.IRTDtmInformation.GetDeviceTypeIdentInfo

        ' The table is built on the first lookup, and this method does not rebuild it once it is
        ' set. Later changes to the version or ident tables are therefore not picked up here.
        If m_DeviceTypeIdentInfos Is Nothing Then
            m_DeviceTypeIdentInfos = CreateDeviceTypeIdentInfos()
        End If

        ' A Guid without an entry returns Nothing. This includes a Guid whose _VERSION row had no
        ' usable ident table or no protocol name.
        If m_DeviceTypeIdentInfos.ContainsKey(deviceTypeGuid) Then
            Return DirectCast(m_DeviceTypeIdentInfos.Item(deviceTypeGuid), FDT.Runtime.RTDeviceTypeIdentInfo)
        Else 'no identification infos
            Return Nothing
        End If 'no identification infos

    End Function 'GetDeviceTypeIdentInfo

    Private Function GetDeviceVersions() As FDT.Runtime.RTDeviceVersionInfo() Implements FDT.Runtime.IRTDtmInformation.GetDeviceVersions

        If m_DeviceVersionInfo Is Nothing Then
            m_DeviceVersionInfo = CreateDeviceVersionInfo()
        End If

        Return m_DeviceVersionInfo
    End Function 'GetDeviceVersions

    ''' <summary>
    ''' Returns the value created in the constructor; unlike the other getters, this one builds
    ''' nothing on demand.
    ''' </summary>
    Private Function GetDtmInfo() As FDT.Runtime.RTDtmInfo Implements FDT.Runtime.IRTDtmInformation.GetDtmInfo

        Return m_DtmInfo

    End Function 'GetDtmInfo

    Private Function GetDtmLanguages() As Integer() Implements FDT.Runtime.IRTDtmInformation.GetDtmLanguages

        If m_DtmLanguages Is Nothing Then
            m_DtmLanguages = CreateDtmLanguages()
        End If

        Return m_DtmLanguages

    End Function 'GetDtmLanguages


    '-----------------------------------------------------------------------------------------------------------
    '-----------------------------------------------------------------------------------------------------------
    'constructor-starter function 
    '-----------------------------------------------------------------------------------------------------------
    '-----------------------------------------------------------------------------------------------------------
    Public Sub New(ByVal aDataServer As CDtmServer)
        MyBase.New()

        If aDataServer Is Nothing Then _
            Throw New ArgumentNullException("aDataServer")

        '-------------------------------------------------------------------------
        '-------------------------------------------------------------------------
        'initialize members set by constructor
        m_DataServer = aDataServer
        'end of initialize members set by constructor
        '-------------------------------------------------------------------------


        '-------------------------------------------------------------------------
        '-------------------------------------------------------------------------
        'initialize members not set by constructor
        m_SpecificDictionary = Nothing
        ' These cache fields start as Nothing, which is the test the getters use to decide whether
        ' to build them.
        m_DeviceTypeIdentInfos = Nothing
        m_DeviceVersionInfo = Nothing
        m_DtmLanguages = Nothing

        ' The DTM info is the one result built eagerly, and it is created only after m_DataServer
        ' has been assigned.
        m_DtmInfo = CreateDtmInfo()
        '-------------------------------------------------------------------------

    End Sub 'new

    ''' <summary>
    ''' Resolves a table value in two steps. A value starting with "&amp;VER." is first replaced by
    ''' the column named after that prefix in the given _VERSION row, so "&amp;VER.Foo" reads column
    ''' Foo of row anVersionRow. The result is then translated by the server, using the specific
    ''' dictionary when one is set. A Nothing aStr makes StartsWith throw.
    ''' </summary>
    Public Function TryResolve(ByVal aVersionTable As CTrovisTable, ByVal anVersionRow As Integer, ByVal aStr As String) As String
        ' The ordinal comparison makes the prefix match case-sensitive and independent of the
        ' current culture.
        If aStr.StartsWith("&VER.", StringComparison.Ordinal) Then
            Dim lstrInfoItemName As String = aStr.Substring("&VER.".Length)
            aStr = aVersionTable.GetItemString(anVersionRow, lstrInfoItemName)
        End If

        If m_SpecificDictionary Is Nothing Then
            Return m_DataServer.TryAllTranslate(aStr)
        Else
            Return m_DataServer.TryAllTranslate(aStr, m_SpecificDictionary)
        End If
    End Function 'TryResolve

    ''' <summary>
    ''' Opens the named table, reads its type-name entries and closes it in Finally, so the table is
    ''' closed even when reading throws. A table that cannot be found gives Nothing.
    ''' </summary>
    Private Function GetTypeNameTableEntries(ByVal aTableName As String) As Hashtable
        Dim lZenvitecTable As CDtmTable = m_DataServer.GetDtmTable(aTableName)
        If (Not lZenvitecTable Is Nothing) Then
            Try
                Return lZenvitecTable.GetTypeNameEntries()
            Finally
                lZenvitecTable.Close()
            End Try
        End If

        Return Nothing
    End Function 'GetTypeNameTableEntries

    ''' <summary>
    ''' A _VERSION row may name its own main table in its "_MAIN" column; an empty entry falls back
    ''' to the table called "_MAIN".
    ''' </summary>
    Private Function GetMainTable(ByVal aVersionTable As CTrovisTable, ByVal anVersionRow As Integer) As Hashtable
        Dim lstrMainTableName As String = aVersionTable.GetItemString(anVersionRow, "_MAIN")
        If lstrMainTableName = "" Then
            lstrMainTableName = "_MAIN"
        End If 'no _MAIN specified

        Return GetTypeNameTableEntries(lstrMainTableName)
    End Function 'GetMainTable

    ''' <summary>
    ''' Builds one identification entry for each _VERSION row that meets all three conditions: its
    ''' deviceTypeGuid parses, its "_DEVIDENT" column names an existing table starting with
    ''' "_DEVIDENT", and its protocol info has a non-empty name. Each row of that ident table yields
    ''' one ident value, with Value and RegExpr passed through TryResolve for the same version row.
    ''' A later row with the same Guid overwrites an earlier one.
    ''' </summary>
    Private Function CreateDeviceTypeIdentInfos() As Hashtable
        Dim lInfos As New Hashtable

        Dim lVersionTable As CTrovisTable = m_DataServer.GetDtmTable("_VERSION")
        If lVersionTable IsNot Nothing Then
            Try 'protection against emtpy or malformed deviceTypeGuid
                ' Because the Try wraps the whole loop, any exception, such as from a malformed
                ' Guid, ends it: the exception is traced, later rows are skipped and the entries
                ' stored so far are returned.
                For lIndex As Integer = 0 To lVersionTable.RowCount - 1
                    '-----------------------------------------------
                    'read device ident
                    Dim lDeviceTypeGuid As New Guid(lVersionTable.GetItemString(lIndex, "deviceTypeGuid"))
                    Dim lstrDevIdentTable As String = lVersionTable.GetItemString(lIndex, "_DEVIDENT")

                    Dim lZenvitecTable As CDtmTable = Nothing
                    If lstrDevIdentTable.StartsWith("_DEVIDENT") Then
                        lZenvitecTable = m_DataServer.GetDtmTable(lstrDevIdentTable)
                        If Not lZenvitecTable Is Nothing Then 'have device identification
                            Dim lDeviceIdentInfo As New FDT.Runtime.RTDeviceTypeIdentInfo
                            ' Sized to the ident table's row count, so 3 rows give indices 0 to 2.
                            ' The array is filled below only if the protocol check passes.
                            lDeviceIdentInfo.IdentValues = New FDT.Runtime.RTDeviceTypeIdentValue(lZenvitecTable.RowCount - 1) {}

                            Dim lMainTable As Hashtable = GetMainTable(lVersionTable, lIndex)
                            lDeviceIdentInfo.ProtocolInfo = GetProtocolInfo(lVersionTable, lIndex, lMainTable)
                            ' Without a protocol name the entry is dropped, though the ident table
                            ' is still closed below.
                            If Not lDeviceIdentInfo.ProtocolInfo.Name = "" Then
                                For lIdentIndex As Integer = 0 To lZenvitecTable.RowCount - 1
                                    With lDeviceIdentInfo.IdentValues(lIdentIndex)
                                        .Name = lZenvitecTable.GetItemString(lIdentIndex, "Name")
                                        .Value = TryResolve(lVersionTable, lIndex, lZenvitecTable.GetItemString(lIdentIndex, "Value"))
                                        .RegExpr = TryResolve(lVersionTable, lIndex, lZenvitecTable.GetItemString(lIdentIndex, "RegExpr"))
                                    End With 'lDeviceIdentInfo.IdentValues
                                Next lIdentIndex 'loop over _DEVIDENT rows

                                lInfos.Item(lDeviceTypeGuid) = lDeviceIdentInfo
                            End If 'protocol type can be determined
                            lZenvitecTable.Close()

                        End If 'have device identification
                    End If 'table name starts with _DEVIDENT

                    ' lZenvitecTable is still Nothing in two cases: the name lacks the _DEVIDENT
                    ' prefix, or the table could not be opened. Both are only traced as warnings,
                    ' and the row is skipped.
                    If lZenvitecTable Is Nothing Then
                        m_DataServer.DtmServerContext.Tracer.ReportMessage(String.Format("Invalid or not existing device type identification table '{0}'.", lstrDevIdentTable), MIDETRA.DTM.Global.Tracing.ITracer.RTSeverity.Warning)
                    End If 'no DevIdent table
                    '-----------------------------------------------
                Next lIndex 'loop over _VERSION rows
            Catch ex As Exception
                m_DataServer.DtmServerContext.Tracer.ReportException(ex, System.Reflection.MethodBase.GetCurrentMethod)
            Finally
                ' The version table is closed whether the loop finishes or stops on an exception.
                lVersionTable.Close()
            End Try
        End If 'have version table

        Return lInfos
    End Function 'CreateDeviceTypeIdentInfos

    ''' <summary>
    ''' Converts the language names found under the data model path into LCIDs, in the same order.
    ''' When Nothing is reported, a single name from LCIDToThreeLetterISO(-1) is used instead. An
    ''' empty array, as opposed to Nothing, gives an empty result.
    ''' </summary>
    Private Function CreateDtmLanguages() As Integer()
        Dim lstrLangs As String() = CDictionaryDesc.GetAvailableLanguages(m_DataServer.DataModelPath)
        If lstrLangs Is Nothing Then
            ReDim lstrLangs(0)
            lstrLangs(0) = CDictionaryDesc.LCIDToThreeLetterISO(-1)
        End If 'no language specified
        Dim returnLangs(lstrLangs.Length - 1) As Integer
        For i As Integer = 0 To returnLangs.Length - 1
            returnLangs(i) = CDictionaryDesc.ThreeLetterISOToLCID(lstrLangs(i))
        Next i
        Return returnLangs
    End Function 'CreateDtmLanguages

End Class 'CDtmInfoProvider
