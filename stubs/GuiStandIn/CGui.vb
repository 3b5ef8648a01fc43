' Stand-in for a DTM GUI in its own application domain: it gets the DTM's remoting root across the remoting boundary and reaches everything else through the stubs.
Imports System.Collections
Imports MIDETRA.DTM.GUI.Interface
Imports MIDETRA.DTM.GUI.Interface.Remoting
Imports MIDETRA.DTM.Remoting

Namespace GuiStandIn

    ''' <summary>
    ''' A GUI that shows what it reads as plain values (tables of names and values).
    ''' </summary>
    Public Class CGui
        Inherits MarshalByRefObject

        Private m_DataServer As CRemoteStub
        Private m_Mirror As CRemoteStub

        ''' <summary>
        ''' A GUI in a new application domain that loads from this domain's base directory.
        ''' </summary>
        Public Shared Function CreateInNewDomain() As CGui
            Dim lSetup As New AppDomainSetup()
            lSetup.ApplicationBase = AppDomain.CurrentDomain.BaseDirectory
            Dim lDomain As AppDomain = AppDomain.CreateDomain("GUI", Nothing, lSetup)
            Return CType(lDomain.CreateInstanceAndUnwrap(GetType(CGui).Assembly.FullName, GetType(CGui).FullName), CGui)
        End Function

        ''' <summary>
        ''' Unmarshals the root, takes the data server stub from its connection point and the
        ''' mirror stub from the data server stub.
        ''' </summary>
        Public Sub Connect(ByVal aRoot As System.Runtime.Remoting.ObjRef)
            Dim lRoot As IRemoteConnectionPoint = CType(System.Runtime.Remoting.RemotingServices.Unmarshal(aRoot), IRemoteConnectionPoint)
            m_Root = lRoot
            m_DataServer = lRoot.GetConnectionPoint()
            m_Mirror = m_DataServer.CreateStub(GetType(IGUIMirror))
        End Sub

        ''' <summary>
        ''' The keys of the data server's root node and of its node with that id.
        ''' </summary>
        Public Function NodeKeys(ByVal astrNodeId As String) As String()
            Dim lServer As IGUIDataServer = CType(m_DataServer, IGUIDataServer)
            Return New String() {lServer.GetRootNode().Key, lServer.GetNode(astrNodeId).Key}
        End Function

        ''' <summary>
        ''' The node that the mirror's GetGroup or GetRootGroupOfFunction (astrSelector) finds, at
        ''' the user level (0 unless given): texts, flags, the texts of its children and its items;
        ''' Nothing when none.
        ''' </summary>
        Public Function ShowNode(ByVal astrSelector As String, ByVal astrId As String, Optional ByVal anUserLevel As Integer = 0) As Hashtable
            Dim lStub As CRemoteStub = m_Mirror.CreateStub(GetType(IGUINavigationNode), astrSelector, astrId)
            If lStub Is Nothing Then Return Nothing
            Dim lNode As IGUINavigationNode = CType(lStub, IGUINavigationNode)
            Dim lShown As New Hashtable
            lShown("Key") = lNode.Key
            lShown("Text") = lNode.Text
            lShown("UiLabel") = lNode.UiLabel
            lShown("ToolTipText") = lNode.ToolTipText
            lShown("ViewOption") = lNode.ControlViewOption()
            lShown("IsReadable") = lNode.IsReadable(anUserLevel, NodeChildOption.Self)
            lShown("IsWriteable") = lNode.IsWriteable(anUserLevel, NodeChildOption.Self)
            lShown("IsPrintable") = lNode.IsPrintable(anUserLevel, NodeChildOption.Self)
            lShown("HasEditableParameters") = lNode.HasEditableParameters(anUserLevel, NodeChildOption.Self)
            lShown("IsVisible") = lNode.IsVisible(anUserLevel)
            lShown("IsExpanded") = lNode.IsExpanded(anUserLevel)
            lShown("IsLocked") = lNode.IsLocked(anUserLevel)
            lShown("State") = lNode.State
            Dim lChildren(lNode.ChildNodeCount - 1) As String
            For lIndex As Integer = 0 To lChildren.Length - 1
                lChildren(lIndex) = CType(lStub.CreateStub(GetType(IGUINavigationNode), String.Empty, CStr(lIndex)), IGUINavigationNode).Text
            Next
            lShown("Children") = lChildren
            Dim lItems(lNode.NodeItemsCount - 1) As Hashtable
            For lIndex As Integer = 0 To lItems.Length - 1
                lItems(lIndex) = ShowItem(lNode, lStub.CreateStub(GetType(IGUINodeItem), CStr(lIndex)), anUserLevel)
            Next
            lShown("Items") = lItems
            Return lShown
        End Function

        ''' <summary>
        ''' A node item: its flags at the user level, a separator's or a parameter's label in the
        ''' node, and a parameter's value, persistent value, help and tooltip.
        ''' </summary>
        Private Shared Function ShowItem(ByVal aNode As IGUINavigationNode, ByVal aItemStub As CRemoteStub, ByVal anUserLevel As Integer) As Hashtable
            Dim lItem As IGUINodeItem = CType(aItemStub, IGUINodeItem)
            Dim lShown As New Hashtable
            lShown("Name") = lItem.Name
            lShown("IsSeparator") = lItem.IsSeparator
            lShown("IsVisible") = lItem.IsVisible(anUserLevel)
            lShown("IsLocked") = lItem.IsLocked(anUserLevel)
            lShown("IsExecutable") = lItem.IsExecutable(anUserLevel)
            If lItem.IsSeparator Then
                Dim lSeparator As IGUISeparator = CType(aItemStub.CreateStub(GetType(IGUISeparator)), IGUISeparator)
                lShown("Label") = lSeparator.Label
                lShown("UiLabel") = lSeparator.UiLabel(aNode)
            Else
                Dim lParameter As IGUIParameter = CType(aItemStub.CreateStub(GetType(IGUIParameter)), IGUIParameter)
                lShown("Label") = lParameter.Label
                lShown("UiLabel") = lParameter.UiLabel(aNode)
                lShown("Value") = lParameter.Value
                lShown("PersistentValue") = lParameter.PersistentValue(aNode)
                lShown("Help") = lParameter.Help
                lShown("ToolTipText") = lParameter.ToolTipText(aNode)
            End If
            Return lShown
        End Function

        ''' <summary>
        ''' The type name of the stub that a chain of requests reaches from the data server stub
        ''' (each an interface type and its arguments); Nothing when a request gives none.
        ''' </summary>
        Public Function StubTypeName(ByVal aTypes() As System.Type, ByVal aArgs()() As String) As String
            Dim lStub As CRemoteStub = m_DataServer
            For lIndex As Integer = 0 To aTypes.Length - 1
                lStub = lStub.CreateStub(aTypes(lIndex), aArgs(lIndex))
                If lStub Is Nothing Then Return Nothing
            Next
            Return lStub.GetType().Name
        End Function

        ''' <summary>
        ''' The properties of the data server's sub-object of interface aType (identification or
        ''' application data), read through its stub.
        ''' </summary>
        Public Function ShowData(ByVal aType As System.Type) As Hashtable
            Dim lStub As CRemoteStub = m_DataServer.CreateStub(aType)
            Dim lShown As New Hashtable
            For Each lProperty As System.Reflection.PropertyInfo In aType.GetProperties()
                lShown(lProperty.Name) = lProperty.GetValue(lStub, Nothing)
            Next
            Return lShown
        End Function

        ''' <summary>
        ''' The main table's entries, or with a name the entries of that common table.
        ''' </summary>
        Public Function TableEntries(Optional ByVal astrTableName As String = Nothing) As Hashtable
            Dim lServer As IGUIDataServer = CType(m_DataServer, IGUIDataServer)
            If astrTableName Is Nothing Then Return lServer.GetMainTableEntries()
            Return lServer.GetTableEntries(astrTableName)
        End Function

        ''' <summary>
        ''' The function that the external control (interface aControlType) of the node, or with
        ''' anItem >= 0 of that parameter item, depends on: read from FunctionDepend and from the
        ''' dependency's own stub.
        ''' </summary>
        Public Function ExternalControlFunction(ByVal aControlType As System.Type, ByVal astrNodeId As String, ByVal anItem As Integer) As String()
            Dim lControl As CRemoteStub = m_Mirror.CreateStub(GetType(IGUINavigationNode), "GetGroup", astrNodeId)
            If anItem < 0 Then
                lControl = lControl.CreateStub(aControlType, "View")
            Else
                lControl = lControl.CreateStub(GetType(IGUINodeItem), CStr(anItem)).CreateStub(GetType(IGUIParameter)).CreateStub(aControlType)
            End If
            Dim lDepend As MIDETRA.DTM.Model.PrivateFunctions.IFunctionDepend = CType(CObj(lControl).FunctionDepend, MIDETRA.DTM.Model.PrivateFunctions.IFunctionDepend)
            Dim lDependStub As MIDETRA.DTM.Model.PrivateFunctions.IFunctionDepend = CType(lControl.CreateStub(GetType(MIDETRA.DTM.Model.PrivateFunctions.IFunctionDepend)), MIDETRA.DTM.Model.PrivateFunctions.IFunctionDepend)
            Return New String() {lDepend.FunctionName, lDependStub.FunctionName}
        End Function

    End Class

End Namespace
