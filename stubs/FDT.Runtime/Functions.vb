' Stand-in for the outside assembly MIDETRA.DTM.FDT.Runtime: the DTM functions (menu, function calls, invoke functions, documentation) and the translator.
Namespace MIDETRA.DTM.FDT.Runtime

    ''' <summary>
    ''' An FDT function call (the function call XML of the frame).
    ''' </summary>
    Public Class CRTFunctionCall

        Public Enum RTFdtApplicationId
            FdtNoApplication
        End Enum

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Copies the given call.
        ''' </summary>
        Public Sub New(ByVal aFunctionCall As CRTFunctionCall)
            Throw New NotImplementedException()
        End Sub

        Public Property FunctionId As Integer
        Public Property ApplicationID As RTFdtApplicationId
        Public Property OperationPhase As String

        Public Function ReadXML(ByVal aFunctionCall As String, ByVal aRtContext As CRTContext) As Boolean
            Throw New NotImplementedException()
        End Function

        Public Function CreateXML(ByVal aRtContext As CRTContext) As String
            Throw New NotImplementedException()
        End Function

        ''' <summary>
        ''' Attaches information to this call at the function manager; Nothing removes it.
        ''' </summary>
        Public Sub AssociateInformation(ByVal aFunctionMan As CRTFunctionMan, ByVal aInformation As Object)
            Throw New NotImplementedException()
        End Sub

        Public Function GetAssociatedInformation(ByVal aFunctionMan As CRTFunctionMan, ByVal aLast As Boolean) As Object
            Throw New NotImplementedException()
        End Function

        Public Shared Function IsOnlineApplicationId(ByVal aApplicationId As RTFdtApplicationId) As Boolean
            Throw New NotImplementedException()
        End Function

        Public Shared Function IsObserverApplicationId(ByVal aApplicationId As RTFdtApplicationId) As Boolean
            Throw New NotImplementedException()
        End Function

        Public Shared Function DecodeApplicationID(ByVal aApplicationId As String) As RTFdtApplicationId
            Throw New NotImplementedException()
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
            Public ReadOnly Property FunctionId As Integer
            Public ReadOnly Property ApplicationId As CRTFunctionCall.RTFdtApplicationId
            Public ReadOnly Property HasGui As Boolean
            Public ReadOnly Property Printable As Boolean
        End Class

        Public ReadOnly Property DefaultFunctionID As String
            Get
                Throw New NotImplementedException()
            End Get
        End Property

        Public ReadOnly Property ActiveOperationPhase As String
            Get
                Throw New NotImplementedException()
            End Get
        End Property

        Public Function GetCachedFunctionInfo(ByVal aFunctionId As Integer) As CRTFunctionInfo
            Throw New NotImplementedException()
        End Function

        Public Shared Function GetActiveFunctionDocuments(ByVal aRtContext As CRTContext) As CRTDtmFunctionInfo.CDocumentItem()
            Throw New NotImplementedException()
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

        Public Sub New(ByVal aRTContext As CRTContext)
            m_RtContext = aRTContext
        End Sub

        Protected ReadOnly Property RTContext As CRTContext
            Get
                Return m_RtContext
            End Get
        End Property

        Public ReadOnly Property DtmFunctions As CRTDtmFunctions
            Get
                Throw New NotImplementedException()
            End Get
        End Property

        Protected Sub RegisterInvokeFunction(ByVal aName As String, ByVal aFunction As DInvokeFunction)
            m_InvokeFunctions(aName) = aFunction
        End Sub

        ''' <summary>
        ''' Tells the frame that the functions changed.
        ''' </summary>
        Public Sub OnFunctionChanged()
            Throw New NotImplementedException()
        End Sub

        Protected Function GetFunctionInfo(ByVal aFuncCall As CRTFunctionCall) As CRTDtmFunctions.CRTFunctionInfo
            Throw New NotImplementedException()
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

        Public Function CreateXML(ByVal aRtContext As CRTContext, ByVal aRootName As String, ByVal aParameterList As IRTParameterList, ByVal aVolatileParameterList As IRTParameterList) As String
            Throw New NotImplementedException()
        End Function

    End Class

    ''' <summary>
    ''' Texts of the runtime from the DTM's dictionaries (CDtmTranslator).
    ''' </summary>
    Public Interface IRTTranslator

        Function GetTextEntry(ByVal aCategory As String, ByVal aKey As String, ByVal aKeyAttribute As String, ByRef aValue As String) As Boolean
        Function BuildDictionaryKey(ByVal aCategory As String, ByVal aKey As String, ByVal aKeyAttribute As String, ByRef aDictKey As String) As Boolean

    End Interface

End Namespace
