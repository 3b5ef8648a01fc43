' Stand-in for the outside assembly MIDETRA.DTM.FDT.Runtime: the DTM functions (menu, function calls, invoke functions, documentation) and the translator.
Namespace MIDETRA.DTM.FDT.Runtime

    ''' <summary>
    ''' An FDT function call (the function call XML of the frame).
    ''' </summary>
    Public Class CRTFunctionCall

        Public Enum RTFdtApplicationId
            FdtNoApplication
            fdtOnlineParameterize
            fdtOfflineParameterize
            fdtDiagnosis
            fdtObserve
        End Enum

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Copies the given call.
        ''' </summary>
        Public Sub New(ByVal aFunctionCall As CRTFunctionCall)
            FunctionId = aFunctionCall.FunctionId
            ApplicationID = aFunctionCall.ApplicationID
            OperationPhase = aFunctionCall.OperationPhase
        End Sub

        Public Property FunctionId As Integer
        Public Property ApplicationID As RTFdtApplicationId
        Public Property OperationPhase As String

        ''' <summary>
        ''' Reads &lt;FunctionCall functionId applicationId operationPhase/&gt;; False when the text is no such call.
        ''' </summary>
        Public Function ReadXML(ByVal aFunctionCall As String, ByVal aRtContext As CRTContext) As Boolean
            Dim lDoc As New System.Xml.XmlDocument()
            Try
                lDoc.LoadXml(aFunctionCall)
            Catch ex As System.Xml.XmlException
                Return False
            End Try
            Dim lCall As System.Xml.XmlElement = TryCast(lDoc.SelectSingleNode("//FunctionCall"), System.Xml.XmlElement)
            Dim lId As Integer
            If lCall Is Nothing OrElse Not Integer.TryParse(lCall.GetAttribute("functionId"), lId) Then Return False
            FunctionId = lId
            ApplicationID = DecodeApplicationID(lCall.GetAttribute("applicationId"))
            OperationPhase = lCall.GetAttribute("operationPhase")
            Return True
        End Function

        Public Function CreateXML(ByVal aRtContext As CRTContext) As String
            Dim lDoc As New System.Xml.XmlDocument()
            Dim lCall As System.Xml.XmlElement = lDoc.CreateElement("FunctionCall")
            lDoc.AppendChild(lDoc.CreateElement("FDT")).AppendChild(lCall)
            lCall.SetAttribute("functionId", FunctionId.ToString())
            If ApplicationID <> RTFdtApplicationId.FdtNoApplication Then lCall.SetAttribute("applicationId", ApplicationID.ToString())
            If Not String.IsNullOrEmpty(OperationPhase) Then lCall.SetAttribute("operationPhase", OperationPhase)
            Return lDoc.OuterXml
        End Function

        ''' <summary>
        ''' Attaches information to this call's function at the function manager; Nothing removes it.
        ''' </summary>
        Public Sub AssociateInformation(ByVal aFunctionMan As CRTFunctionMan, ByVal aInformation As Object)
            If aInformation Is Nothing Then
                aFunctionMan.m_AssociatedInformation.Remove(FunctionId)
            Else
                If Not aFunctionMan.m_AssociatedInformation.ContainsKey(FunctionId) Then aFunctionMan.m_AssociatedInformation(FunctionId) = New List(Of Object)()
                aFunctionMan.m_AssociatedInformation(FunctionId).Add(aInformation)
            End If
        End Sub

        ''' <summary>
        ''' The last (or first) information attached to this call's function; Nothing when none.
        ''' </summary>
        Public Function GetAssociatedInformation(ByVal aFunctionMan As CRTFunctionMan, ByVal aLast As Boolean) As Object
            Dim lInformation As List(Of Object) = Nothing
            If Not aFunctionMan.m_AssociatedInformation.TryGetValue(FunctionId, lInformation) Then Return Nothing
            Return If(aLast, lInformation(lInformation.Count - 1), lInformation(0))
        End Function

        Public Shared Function IsOnlineApplicationId(ByVal aApplicationId As RTFdtApplicationId) As Boolean
            Return aApplicationId = RTFdtApplicationId.fdtOnlineParameterize OrElse aApplicationId = RTFdtApplicationId.fdtDiagnosis OrElse aApplicationId = RTFdtApplicationId.fdtObserve
        End Function

        Public Shared Function IsObserverApplicationId(ByVal aApplicationId As RTFdtApplicationId) As Boolean
            Return aApplicationId = RTFdtApplicationId.fdtObserve
        End Function

        ''' <summary>
        ''' The application id of that name (case ignored); FdtNoApplication for any other text.
        ''' </summary>
        Public Shared Function DecodeApplicationID(ByVal aApplicationId As String) As RTFdtApplicationId
            Dim lId As RTFdtApplicationId
            If [Enum].TryParse(aApplicationId, True, lId) AndAlso [Enum].IsDefined(GetType(RTFdtApplicationId), lId) Then Return lId
            Return RTFdtApplicationId.FdtNoApplication
        End Function

    End Class

    ''' <summary>
    ''' The DTM's functions as the runtime knows them.
    ''' </summary>
    Public Class CRTDtmFunctions

        ''' <summary>
        ''' What the runtime keeps about one function.
        ''' </summary>
        Public Class CRTFunctionInfo
            Friend Sub New(ByVal aItem As CRTDtmFunctionInfo.CInvokeFunctionItem)
                FunctionId = aItem.TreeId
                ApplicationId = aItem.ApplicationId
                HasGui = TypeOf aItem Is CRTDtmFunctionInfo.CUIFunctionItem
                Printable = HasGui AndAlso CType(aItem, CRTDtmFunctionInfo.CUIFunctionItem).Printable
            End Sub
            Public ReadOnly Property FunctionId As Integer
            Public ReadOnly Property ApplicationId As CRTFunctionCall.RTFdtApplicationId
            Public ReadOnly Property HasGui As Boolean
            Public ReadOnly Property Printable As Boolean
        End Class

        Private ReadOnly m_Infos As New Dictionary(Of Integer, CRTFunctionInfo)()

        ''' <summary>
        ''' Caches the functions of the menu (Nothing: none) by function id.
        ''' </summary>
        Friend Sub New(ByVal aInfo As CRTDtmFunctionInfo)
            If aInfo Is Nothing Then Return
            DefaultFunctionID = aInfo.DefaultFunctionTreeId.ToString()
            CacheItems(aInfo.Items)
        End Sub

        Private Sub CacheItems(ByVal aItems As CRTDtmFunctionInfo.CFunctionItem())
            For Each lItem As CRTDtmFunctionInfo.CFunctionItem In aItems
                If TypeOf lItem Is CRTDtmFunctionInfo.CFunctionGroup Then
                    CacheItems(CType(lItem, CRTDtmFunctionInfo.CFunctionGroup).Items)
                ElseIf TypeOf lItem Is CRTDtmFunctionInfo.CInvokeFunctionItem Then
                    Dim lInfo As New CRTFunctionInfo(CType(lItem, CRTDtmFunctionInfo.CInvokeFunctionItem))
                    m_Infos(lInfo.FunctionId) = lInfo
                End If
            Next
        End Sub

        ''' <summary>
        ''' The menu's default function tree id as text; empty without a menu.
        ''' </summary>
        Public ReadOnly Property DefaultFunctionID As String = String.Empty

        ''' <summary>
        ''' The operation phase the frame set; the frame stand-in sets none.
        ''' </summary>
        Public ReadOnly Property ActiveOperationPhase As String = String.Empty

        Public Function GetCachedFunctionInfo(ByVal aFunctionId As Integer) As CRTFunctionInfo
            Dim lInfo As CRTFunctionInfo = Nothing
            m_Infos.TryGetValue(aFunctionId, lInfo)
            Return lInfo
        End Function

        ''' <summary>
        ''' The documents of the current language: texts Fdt.Document.1, .2 ... (label) with their
        ''' ".file" texts (file or URL), up to the first number without a label.
        ''' </summary>
        Public Shared Function GetActiveFunctionDocuments(ByVal aRtContext As CRTContext) As CRTDtmFunctionInfo.CDocumentItem()
            Dim lDocuments As New List(Of CRTDtmFunctionInfo.CDocumentItem)()
            Dim lLabel As String = Nothing
            While aRtContext.Translator.GetTextEntry("Document", (lDocuments.Count + 1).ToString(), "text", lLabel)
                Dim lFile As String = String.Empty
                aRtContext.Translator.GetTextEntry("Document", (lDocuments.Count + 1).ToString(), "file", lFile)
                lDocuments.Add(New CRTDtmFunctionInfo.CDocumentItem(lLabel, lFile))
                lLabel = Nothing
            End While
            Return lDocuments.ToArray()
        End Function

    End Class

    ''' <summary>
    ''' The function menu that the data model builds (IRTDataModel.GetDtmFunctions).
    ''' </summary>
    Public Class CRTDtmFunctionInfo

        Public Enum DtmFunctionState
            Undefined
            Inactive
            Active
            Completed
        End Enum

        Public Class CFunctionItem
            Public Property Name As String
            Public Property Label As String
            Public Property Descriptor As String
        End Class

        Public Class CFunctionGroup
            Inherits CFunctionItem
            Public Property Items As CFunctionItem()
        End Class

        Public Class CInvokeFunctionItem
            Inherits CFunctionItem
            Public Property ApplicationId As CRTFunctionCall.RTFdtApplicationId
            Public Property FunctionState As DtmFunctionState
            Public Property TreeId As Integer
            Public Property Visible As Boolean
        End Class

        Public Class CUIFunctionItem
            Inherits CInvokeFunctionItem
            Public Property Printable As Boolean
        End Class

        ''' <summary>
        ''' A document of the help menu.
        ''' </summary>
        Public Class CDocumentItem
            Friend Sub New(ByVal aLabel As String, ByVal aFileOrUrl As String)
                Label = aLabel
                FileOrUrl = aFileOrUrl
            End Sub
            Public ReadOnly Property Label As String
            Public ReadOnly Property FileOrUrl As String
        End Class

        Public Property DefaultFunctionTreeId As Integer
        Public Property DocumentsLabel As String
        Public Property Items As CFunctionItem()

    End Class

    ''' <summary>
    ''' The function manager: functions, invoke functions, user interfaces and documentation.
    ''' </summary>
    Public Class CRTFunctionMan

        Public Enum InvokeFunctionResult
            Processing
            FinishWithError
        End Enum

        ''' <summary>
        ''' A function that runs when its name is invoked (RegisterInvokeFunction).
        ''' </summary>
        Public Delegate Function DInvokeFunction(ByVal aInvokeID As String, ByVal aFuncInfo As CRTDtmFunctions.CRTFunctionInfo) As InvokeFunctionResult

        Private ReadOnly m_RtContext As CRTContext
        Private ReadOnly m_InvokeFunctions As New Hashtable()
        Private m_DtmFunctions As CRTDtmFunctions
        ''' <summary>
        ''' Information attached to function calls (CRTFunctionCall.AssociateInformation), by function id.
        ''' </summary>
        Friend ReadOnly m_AssociatedInformation As New Dictionary(Of Integer, List(Of Object))()

        Public Sub New(ByVal aRTContext As CRTContext)
            m_RtContext = aRTContext
        End Sub

        Protected ReadOnly Property RTContext As CRTContext
            Get
                Return m_RtContext
            End Get
        End Property

        ''' <summary>
        ''' The data model's functions (IRTDataModel.GetDtmFunctions), read at the first request.
        ''' </summary>
        Public ReadOnly Property DtmFunctions As CRTDtmFunctions
            Get
                If m_DtmFunctions Is Nothing Then OnFunctionChanged()
                Return m_DtmFunctions
            End Get
        End Property

        Protected Sub RegisterInvokeFunction(ByVal aName As String, ByVal aFunction As DInvokeFunction)
            m_InvokeFunctions(aName) = aFunction
        End Sub

        ''' <summary>
        ''' The functions changed: they are read again from the data model.
        ''' </summary>
        Public Sub OnFunctionChanged()
            m_DtmFunctions = New CRTDtmFunctions(m_RtContext.DataModel.GetDtmFunctions())
        End Sub

        ''' <summary>
        ''' Runs the invoke function registered under the name for the function of that id;
        ''' FinishWithError when no function has that name.
        ''' </summary>
        Public Function InvokeFunction(ByVal aInvokeID As String, ByVal aName As String, ByVal aFunctionId As Integer) As InvokeFunctionResult
            Dim lFunction As DInvokeFunction = CType(m_InvokeFunctions(aName), DInvokeFunction)
            If lFunction Is Nothing Then Return InvokeFunctionResult.FinishWithError
            Return lFunction(aInvokeID, DtmFunctions.GetCachedFunctionInfo(aFunctionId))
        End Function

        Protected Function GetFunctionInfo(ByVal aFuncCall As CRTFunctionCall) As CRTDtmFunctions.CRTFunctionInfo
            Return DtmFunctions.GetCachedFunctionInfo(aFuncCall.FunctionId)
        End Function

        ''' <summary>
        ''' The user interface type for the call; Nothing when there is none.
        ''' </summary>
        Public Overridable Function GetActiveXControl(ByVal aFuncCall As CRTFunctionCall) As Type
            Throw New NotImplementedException()
        End Function

        Public Overridable Function GetDocumentationXML(ByVal aFuncCall As CRTFunctionCall) As String
            Throw New NotImplementedException()
        End Function

    End Class

    ''' <summary>
    ''' Builds the documentation XML of a function from parameter lists.
    ''' </summary>
    Public Class CRTDtmDocumentation

        ''' <summary>
        ''' The root element (the FDT data types bound to the prefix "fdt") holds a Heading (label)
        ''' per directory of the list, with what lies under it, and a Variable per parameter as the
        ''' parameter writes it (WriteToDocVariable).
        ''' </summary>
        Public Function CreateXML(ByVal aRtContext As CRTContext, ByVal aRootName As String, ByVal aParameterList As IRTParameterList, ByVal aVolatileParameterList As IRTParameterList) As String
            Dim lDoc As New System.Xml.XmlDocument()
            Dim lRoot As System.Xml.XmlElement = lDoc.CreateElement(aRootName)
            lRoot.SetAttribute("xmlns:fdt", "x-schema:FDTDataTypesSchema.xml")
            lDoc.AppendChild(lRoot)
            WriteLevel(aRtContext, aParameterList, aParameterList.First(), lRoot)
            Return lDoc.OuterXml
        End Function

        Private Sub WriteLevel(ByVal aRtContext As CRTContext, ByVal aList As IRTParameterList, ByVal aFirst As IRTParameter, ByVal aParent As System.Xml.XmlElement)
            Dim lCurrent As IRTParameter = aFirst
            While lCurrent IsNot Nothing
                If lCurrent.IsDirectory Then
                    Dim lHeading As System.Xml.XmlElement = aRtContext.XmlHelpers.AddElement("Heading", aParent)
                    aRtContext.XmlHelpers.AddAttribute("label", lCurrent.Label, lHeading)
                    WriteLevel(aRtContext, aList, aList.FirstChildOf(lCurrent), lHeading)
                Else
                    Dim lVariable As System.Xml.XmlElement = aRtContext.XmlHelpers.AddElement("Variable", aParent)
                    If Not lCurrent.WriteToDocVariable(lVariable) Then aParent.RemoveChild(lVariable)
                End If
                lCurrent = aList.NextOf(lCurrent)
            End While
        End Sub

    End Class

    ''' <summary>
    ''' Texts of the runtime from the DTM's dictionaries (CDtmTranslator).
    ''' </summary>
    Public Interface IRTTranslator

        Function GetTextEntry(ByVal aCategory As String, ByVal aKey As String, ByVal aKeyAttribute As String, ByRef aValue As String) As Boolean
        Function BuildDictionaryKey(ByVal aCategory As String, ByVal aKey As String, ByVal aKeyAttribute As String, ByRef aDictKey As String) As Boolean

    End Interface

End Namespace
