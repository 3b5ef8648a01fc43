' Stand-in for the outside assembly MIDETRA.DTM.Model.DataModel: the device parameter of the data model.
Namespace MIDETRA.DTM.Model.DataModel

    ''' <summary>
    ''' Transaction id of a parameter that only a command carries (a Com element of the
    ''' description's Request or Response).
    ''' </summary>
    Friend Class CComTransId
        Implements Global.ICS.Libraries.ProcessModel.IProcessTransId

        Friend ReadOnly Command As String
        Friend ReadOnly Desc As System.Xml.XmlElement

        Friend Sub New(ByVal astrCommand As String, ByVal aDesc As System.Xml.XmlElement)
            Command = astrCommand
            Desc = aDesc
        End Sub
    End Class

    ''' <summary>
    ''' Semantic information of a parameter: FDT data type, item kind and semantic ids per
    ''' application domain, from the description's FdtType, ItemKind and Semantic
    ''' ("domain=id;...") attributes.
    ''' </summary>
    Public Class CParameterSemantic

        Private ReadOnly m_Desc As System.Xml.XmlElement
        Private ReadOnly m_DomainValues As New System.Collections.Generic.Dictionary(Of String, String)

        Friend Sub New(ByVal aDesc As System.Xml.XmlElement)
            m_Desc = aDesc
            For Each lstrEntry As String In aDesc.GetAttribute("Semantic").Split(New Char() {";"c}, StringSplitOptions.RemoveEmptyEntries)
                Dim lParts As String() = lstrEntry.Split("="c)
                m_DomainValues(lParts(0).Trim()) = If(lParts.Length > 1, lParts(1).Trim(), String.Empty)
            Next
        End Sub

        Public ReadOnly Property Type() As String
            Get
                Return m_Desc.GetAttribute("FdtType")
            End Get
        End Property

        Public ReadOnly Property Kind() As String
            Get
                Return m_Desc.GetAttribute("ItemKind")
            End Get
        End Property

        Public ReadOnly Property Domains() As String()
            Get
                Return New System.Collections.Generic.List(Of String)(m_DomainValues.Keys).ToArray()
            End Get
        End Property

        ''' <summary>
        ''' The semantic id in the domain; "" for a domain the parameter has none in.
        ''' </summary>
        Public ReadOnly Property DomainValue(ByVal astrDomain As String) As String
            Get
                Dim lstrValue As String = String.Empty
                m_DomainValues.TryGetValue(astrDomain, lstrValue)
                Return lstrValue
            End Get
        End Property
    End Class

    ''' <summary>
    ''' State flags of a parameter value.
    ''' </summary>
    Public Class CParameterState

        Private ReadOnly m_Parameter As CParameter

        Friend Sub New(ByVal aParameter As CParameter)
            m_Parameter = aParameter
        End Sub

        ''' <summary>
        ''' A client changed the value (it is modified).
        ''' </summary>
        Public ReadOnly Property IsChanged() As Boolean
            Get
                Return m_Parameter.IsModified
            End Get
        End Property

        ''' <summary>
        ''' The parameter has a range and its value lies outside it.
        ''' </summary>
        Public ReadOnly Property IsOutOfRange() As Boolean
            Get
                Return m_Parameter.Range.Count > 0 AndAlso Not m_Parameter.Range.IsBetween(m_Parameter.Value)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Selection conditions over the parameter state.
    ''' </summary>
    Public Class CParameterSelectState

        ''' <summary>
        ''' Selects every parameter.
        ''' </summary>
        Public Shared ReadOnly Property All() As Global.ICS.Libraries.ProcessModel.IProcessObjectSelectCondition
            Get
                Return New CParameterCondition(Function(aParameter As CParameter) True)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' A condition that selects the parameters a test on the parameter accepts.
    ''' </summary>
    Friend Class CParameterCondition
        Implements Global.ICS.Libraries.ProcessModel.IProcessObjectSelectCondition

        Private ReadOnly m_Test As Func(Of CParameter, Boolean)

        Friend Sub New(ByVal aTest As Func(Of CParameter, Boolean))
            m_Test = aTest
        End Sub

        Public Function IsSelected(ByVal aTag As Global.ICS.Libraries.ProcessModel.CProcessTag) As Boolean Implements Global.ICS.Libraries.ProcessModel.IProcessObjectSelectCondition.IsSelected
            Return TypeOf aTag Is CParameter AndAlso m_Test(CType(aTag, CParameter))
        End Function
    End Class

    ''' <summary>
    ''' A parameter of a block: value, ranges, enumerations, access and GUI properties.
    ''' </summary>
    Public Class CParameter
        Inherits Global.ICS.Libraries.ProcessModel.CProcessTag
        Implements Global.ICS.Libraries.Core.ICloneSource

        ''' <summary>
        ''' Who controls the parameter while it is registered.
        ''' </summary>
        Public Enum eControlingContext
            CxcontGui
        End Enum

        Public Enum eCompare
            CompareWithOffline
            CompareWithOnline
        End Enum

        Private m_Name As String
        Private m_DataType As System.TypeCode
        Private m_GlobalData As IMirrorGlobalData
        Private m_Desc As System.Xml.XmlElement
        Private m_strDefault As String = String.Empty
        Private m_bInvalid As Boolean

        ''' <summary>
        ''' Parameter created for a communication transaction id.
        ''' </summary>
        Public Sub New(ByVal aTransId As Global.ICS.Libraries.ProcessModel.IProcessTransId)
            MyBase.New()
            Dim lTransId As CComTransId = CType(aTransId, CComTransId)
            m_Name = lTransId.Desc.GetAttribute("Name")
            m_DataType = CType([Enum].Parse(GetType(System.TypeCode), lTransId.Desc.GetAttribute("Type")), System.TypeCode)
            m_TransId = aTransId
            Load(lTransId.Desc)
        End Sub

        Public Sub New(ByVal astrName As String, ByVal aDataType As System.TypeCode, ByVal aGlobalData As IMirrorGlobalData)
            MyBase.New()
            m_Name = astrName
            m_DataType = aDataType
            m_GlobalData = aGlobalData
        End Sub

        ''' <summary>
        ''' A sub server's copy: description, value, modified flag, error and state keys; it
        ''' belongs to the clone of the parameter's mirror.
        ''' </summary>
        Protected Sub New(ByVal aParam As CParameter, ByVal aProvider As Global.ICS.Libraries.Core.ICloneProvider)
            MyBase.New()
            m_Name = aParam.m_Name
            m_DataType = aParam.m_DataType
            m_GlobalData = CType(CType(aProvider, Global.ICS.Libraries.Core.CCloneProvider).CloneOf(aParam.m_GlobalData), IMirrorGlobalData)
            m_Desc = aParam.m_Desc
            m_strDefault = aParam.m_strDefault
            m_bInvalid = aParam.m_bInvalid
            m_TransId = aParam.m_TransId
            m_Value = aParam.m_Value
            m_bModified = aParam.m_bModified
            m_ErrorCode = aParam.m_ErrorCode
            m_EnabledKeys.UnionWith(aParam.m_EnabledKeys)
        End Sub

        ''' <summary>
        ''' Keeps the description of the parameter; the value starts as its Default. A block's
        ''' parameter is known to transactions by "Block.Name".
        ''' </summary>
        Friend Sub Load(ByVal aDesc As System.Xml.XmlElement)
            If m_TransId Is Nothing Then m_TransId = New Global.ICS.Libraries.ProcessModel.CProcessTagName(CType(aDesc.ParentNode, System.Xml.XmlElement).GetAttribute("Name") & "." & m_Name)
            m_Desc = aDesc
            m_strDefault = aDesc.GetAttribute("Default")
            m_Value = New Global.ICS.Libraries.ProcessModel.CProcessValue(m_strDefault, m_DataType)
        End Sub

#Region " Selection conditions "

        ''' <summary>
        ''' Selects the parameters whose description's State attribute ("key[=value],...", e.g.
        ''' "D" for a part of the device status) holds the state with that value ("" for none).
        ''' </summary>
        Public Shared Function GetStateCondition(ByVal astrState As String, ByVal astrValue As String) As Global.ICS.Libraries.ProcessModel.IProcessObjectSelectCondition
            Return New CParameterCondition(Function(aParameter As CParameter) Array.IndexOf(aParameter.m_Desc.GetAttribute("State").Split(","c), If(astrValue = String.Empty, astrState, astrState & "=" & astrValue)) >= 0)
        End Function

        ''' <summary>
        ''' Selects the parameters that have a semantic id in some application domain.
        ''' </summary>
        Public Shared Function GetSemanticCondition() As Global.ICS.Libraries.ProcessModel.IProcessObjectSelectCondition
            Return New CParameterCondition(Function(aParameter As CParameter) aParameter.Semantic IsNot Nothing AndAlso _
                Array.Exists(aParameter.Semantic.Domains, Function(aDomain As String) aParameter.Semantic.DomainValue(aDomain) <> String.Empty))
        End Function

#End Region

#Region " Names and texts "

        Public ReadOnly Property Name() As String
            Get
                Return m_Name
            End Get
        End Property

        ''' <summary>
        ''' The description's ShortName (a text reference translated); without one the Name.
        ''' </summary>
        Public Overridable ReadOnly Property ShortName() As String
            Get
                If Not m_Desc.HasAttribute("ShortName") Then Return m_Name
                Return Translate(m_Desc.GetAttribute("ShortName"))
            End Get
        End Property

        Public Overridable ReadOnly Property Label() As String
            Get
                Return Translate(m_Desc.GetAttribute("Label"))
            End Get
        End Property

        ''' <summary>
        ''' A description text; "@Key" is looked up in the mirror's dictionary.
        ''' </summary>
        Private Function Translate(ByVal astrText As String) As String
            Dim lMirror As Global.MIDETRA.DTM.Model.DataServer.CMirror = TryCast(m_GlobalData, Global.MIDETRA.DTM.Model.DataServer.CMirror)
            If lMirror Is Nothing Then Return astrText
            Return lMirror.Translate(astrText)
        End Function

        Public ReadOnly Property Help() As String
            Get
                Return Translate(m_Desc.GetAttribute("Help"))
            End Get
        End Property

        Public ReadOnly Property Unit() As String
            Get
                Return Translate(m_Desc.GetAttribute("Unit"))
            End Get
        End Property

        ''' <summary>
        ''' The text of the error the last transaction left (ErrorCode), else why the last edit
        ''' was refused; "" when there is none.
        ''' </summary>
        Public ReadOnly Property ErrorText() As String
            Get
                If m_ErrorCode Is Nothing Then Return If(m_strEditError, String.Empty)
                Return m_ErrorCode.Text
            End Get
        End Property

        ''' <summary>
        ''' Nothing when the description gives the parameter no FDT data type (FdtType).
        ''' </summary>
        Public ReadOnly Property Semantic() As CParameterSemantic
            Get
                If m_Desc.GetAttribute("FdtType") = String.Empty Then Return Nothing
                Return New CParameterSemantic(m_Desc)
            End Get
        End Property

        ''' <summary>
        ''' Help text of the parameter in the given navigation node (its tooltip there).
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal aNode As Global.MIDETRA.DTM.GUI.Interface.Remoting.IGUINavigationNode) As String
            Get
                If aNode Is Nothing Then Return String.Empty
                Return aNode.ToolTipText(m_Name)
            End Get
        End Property

        ''' <summary>
        ''' The GUI label: the label with the given help text (CLabelFormatter).
        ''' </summary>
        Public Function GetUiLabel(ByVal astrValue As String) As String
            Return m_GlobalData.LabelFormatter.BuildLabel(Label, astrValue)
        End Function

#End Region

#Region " Value "

        Public ReadOnly Property DataType() As System.TypeCode
            Get
                Return m_DataType
            End Get
        End Property

        ''' <summary>
        ''' The type of the value in the device: the description's Type (DataType may differ, a bit enumerator's is Int64).
        ''' </summary>
        Friend ReadOnly Property DeviceDataType() As System.TypeCode
            Get
                Return CType([Enum].Parse(GetType(System.TypeCode), m_Desc.GetAttribute("Type")), System.TypeCode)
            End Get
        End Property

        ''' <summary>
        ''' Enumeration with Enum entries in the description, Bitfield with Bit entries.
        ''' </summary>
        Public ReadOnly Property Style() As Global.MIDETRA.DTM.Model.DataBinding.ParameterStyle
            Get
                If m_Desc.SelectSingleNode("Enum") IsNot Nothing Then Return Global.MIDETRA.DTM.Model.DataBinding.ParameterStyle.Enumeration
                If m_Desc.SelectSingleNode("Bit") IsNot Nothing Then Return Global.MIDETRA.DTM.Model.DataBinding.ParameterStyle.Bitfield
                Return Global.MIDETRA.DTM.Model.DataBinding.ParameterStyle.SingleValue
            End Get
        End Property

        Public ReadOnly Property IsNumeric() As Boolean
            Get
                Return m_DataType >= TypeCode.SByte AndAlso m_DataType <= TypeCode.Decimal
            End Get
        End Property

        Public ReadOnly Property DefaultValue() As String
            Get
                Return m_strDefault
            End Get
        End Property

        ''' <summary>
        ''' When the value was taken (UTC); Date.MinValue while there is none.
        ''' </summary>
        Public ReadOnly Property TimeStamp() As Date
            Get
                If m_Value Is Nothing Then Return Date.MinValue
                Return m_Value.TimeStamp
            End Get
        End Property

        ''' <summary>
        ''' The description's Length of a text; 0 when it gives none.
        ''' </summary>
        Public ReadOnly Property TextLength() As Integer
            Get
                Dim lnLength As Integer
                Integer.TryParse(m_Desc.GetAttribute("Length"), lnLength)
                Return lnLength
            End Get
        End Property

        ''' <summary>
        ''' The parameter's element of the device description.
        ''' </summary>
        Friend ReadOnly Property Description() As System.Xml.XmlElement
            Get
                Return m_Desc
            End Get
        End Property

        ''' <summary>
        ''' The texts (translated) of the Enum entries in order, of the Bit entries by bit number ("" for a bit without one).
        ''' </summary>
        Public ReadOnly Property ValueList() As String()
            Get
                Dim lTexts As New System.Collections.Generic.List(Of String)
                For Each lEnum As System.Xml.XmlElement In m_Desc.SelectNodes("Enum")
                    lTexts.Add(Translate(lEnum.GetAttribute("Text")))
                Next
                For Each lBit As System.Xml.XmlElement In m_Desc.SelectNodes("Bit")
                    Dim lnBit As Integer = CInt(Math.Log(CDbl(lBit.GetAttribute("Value")), 2))
                    While lTexts.Count <= lnBit
                        lTexts.Add(String.Empty)
                    End While
                    lTexts(lnBit) = Translate(lBit.GetAttribute("Text"))
                Next
                Return lTexts.ToArray()
            End Get
        End Property

        ''' <summary>
        ''' The raw values (Value) of the Enum and Bit entries, in the order of their display names (GetRawDispValues).
        ''' </summary>
        Public ReadOnly Property RawDisplayList() As String()
            Get
                Dim lRaws As New System.Collections.Generic.List(Of String)
                For Each lEntry As System.Xml.XmlElement In m_Desc.SelectNodes("Enum|Bit")
                    lRaws.Add(lEntry.GetAttribute("Value"))
                Next
                Return lRaws.ToArray()
            End Get
        End Property

        Public Property ParameterSource() As Global.MIDETRA.DTM.Model.DataBinding.ParameterSource

        ''' <summary>
        ''' False, aValue unchanged, while the value is empty.
        ''' </summary>
        Public Function GetValue(ByRef aValue As Object) As Boolean
            If m_Value Is Nothing Then Return False
            Return m_Value.GetValue(aValue)
        End Function

        ''' <summary>
        ''' The value as the originator sees it: AnyClient sees the current value (empty while none is set);
        ''' a history client that changed it sees it as it was before its first change.
        ''' </summary>
        Public Function GetValue(ByVal aOriginator As Global.ICS.Libraries.ProcessModel.IHistoryOriginator, ByVal aHistory As Global.ICS.Libraries.ProcessModel.IProcessHistory) As Global.ICS.Libraries.ProcessModel.CProcessValue
            Dim lMirror As Global.ICS.Libraries.ProcessModel.CProcessMirror = TryCast(aHistory, Global.ICS.Libraries.ProcessModel.CProcessMirror)
            Dim lRecorded As Global.ICS.Libraries.ProcessModel.CProcessValue = Nothing
            If lMirror IsNot Nothing AndAlso lMirror.TryGetRecorded(CType(aOriginator, Global.ICS.Libraries.ProcessModel.CProcessHistoryClient), Me, lRecorded) Then Return If(lRecorded, Global.ICS.Libraries.ProcessModel.CProcessValue.Empty)
            If m_Value Is Nothing Then Return Global.ICS.Libraries.ProcessModel.CProcessValue.Empty
            Return m_Value
        End Function

        ''' <summary>
        ''' Stores the value converted to the parameter's data type, with its time stamp; False
        ''' (value unchanged) for an empty value or one that does not convert.
        ''' </summary>
        Public Function SetValue(ByVal aValue As Global.ICS.Libraries.ProcessModel.CProcessValue, Optional ByVal abForced As Boolean = False) As Boolean
            Dim lObject As Object = Nothing
            If aValue Is Nothing OrElse Not aValue.GetValue(lObject) Then Return False
            Dim lValue As New Global.ICS.Libraries.ProcessModel.CProcessValue(lObject, m_DataType)
            If lValue.IsEmpty Then Return False
            lValue.TimeStamp = aValue.TimeStamp
            m_Value = lValue
            Dim lMirror As Global.MIDETRA.DTM.Model.DataServer.CMirror = TryCast(m_GlobalData, Global.MIDETRA.DTM.Model.DataServer.CMirror)
            If lMirror IsNot Nothing Then lMirror.OnParameterChanged(Me)
            Return True
        End Function

        ''' <summary>
        ''' A client's change goes through the mirror's IParameterNotify_SetValue, which keeps the
        ''' value before it in the client's history, sets the value and marks the parameter modified.
        ''' </summary>
        Public Function SetValueModified(ByVal astrClient As String, ByVal aValue As Global.ICS.Libraries.ProcessModel.CProcessValue) As Boolean
            Dim lMirror As Global.MIDETRA.DTM.Model.DataServer.CMirror = TryCast(m_GlobalData, Global.MIDETRA.DTM.Model.DataServer.CMirror)
            If lMirror IsNot Nothing Then Return lMirror.NotifySetValue(astrClient, Me, aValue)
            If Not SetValue(aValue) Then Return False
            m_bModified = True
            Return True
        End Function

        ''' <summary>
        ''' The raw value of the enumeration entry with that display name; CProcessValue.Empty when none has it.
        ''' </summary>
        Public Function GetClassRawValue(ByVal astrDisplayValue As String) As Global.ICS.Libraries.ProcessModel.CProcessValue
            Dim lRawValues() As Global.ICS.Libraries.ProcessModel.CProcessValue = Nothing
            Dim lnIndex As Integer = Array.IndexOf(If(GetRawDispValues(lRawValues), New String() {}), astrDisplayValue)
            If lnIndex < 0 Then Return Global.ICS.Libraries.ProcessModel.CProcessValue.Empty
            Return lRawValues(lnIndex)
        End Function

        Public Function GetClassDisplayValue() As String
            Return GetClassDisplayValue(m_Value)
        End Function

        ''' <summary>
        ''' The text of the value's Enum entry (translated), else the value in invariant notation.
        ''' </summary>
        Public Function GetClassDisplayValue(ByVal aValue As Global.ICS.Libraries.ProcessModel.CProcessValue) As String
            Dim lObject As Object = Nothing
            If aValue Is Nothing OrElse Not aValue.GetValue(lObject) Then Return String.Empty
            Dim lstrValue As String = System.Convert.ToString(lObject, System.Globalization.CultureInfo.InvariantCulture)
            Dim lEnum As System.Xml.XmlElement = EnumEntryOf(lstrValue)
            If lEnum Is Nothing Then Return lstrValue
            Return Translate(lEnum.GetAttribute("Text"))
        End Function

        ''' <summary>
        ''' The Enum entry whose Value is the value in invariant notation; Nothing when none is.
        ''' </summary>
        Private Function EnumEntryOf(ByVal astrValue As String) As System.Xml.XmlElement
            For Each lEnum As System.Xml.XmlElement In m_Desc.SelectNodes("Enum")
                If lEnum.GetAttribute("Value") = astrValue Then Return lEnum
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' Display names of the enumeration entries; aRawValues gets the raw value of each entry.
        ''' </summary>
        Public Function GetRawDispValues(ByRef aRawValues() As Global.ICS.Libraries.ProcessModel.CProcessValue) As String()
            Dim lEntries As System.Xml.XmlNodeList = m_Desc.SelectNodes("Enum|Bit")
            If lEntries.Count = 0 Then Return Nothing
            Dim lNames(lEntries.Count - 1) As String
            ReDim aRawValues(lEntries.Count - 1)
            For lIndex As Integer = 0 To lEntries.Count - 1
                Dim lEntry As System.Xml.XmlElement = CType(lEntries(lIndex), System.Xml.XmlElement)
                lNames(lIndex) = Translate(lEntry.GetAttribute("Text"))
                aRawValues(lIndex) = New Global.ICS.Libraries.ProcessModel.CProcessValue(lEntry.GetAttribute("Value"), m_DataType)
            Next
            Return lNames
        End Function

#End Region

#Region " Ranges "

        ''' <summary>
        ''' The description's Range ("min..max"); without one a range without limits.
        ''' </summary>
        Public ReadOnly Property Range() As Global.ICS.Libraries.ProcessModel.CProcessRange
            Get
                Return Global.ICS.Libraries.ProcessModel.CProcessRange.Parse(m_Desc.GetAttribute("Range"), m_DataType)
            End Get
        End Property

        Public ReadOnly Property RangeCount() As Integer
            Get
                Return Range.Count
            End Get
        End Property

        ''' <summary>
        ''' The lower bounds as display texts (current culture).
        ''' </summary>
        Public ReadOnly Property RangeMinValues() As String()
            Get
                Return BoundTexts(False)
            End Get
        End Property

        Public ReadOnly Property RangeMaxValues() As String()
            Get
                Return BoundTexts(True)
            End Get
        End Property

        Private Function BoundTexts(ByVal abMax As Boolean) As String()
            Dim lRange As Global.ICS.Libraries.ProcessModel.CProcessRange = Range
            Dim lTexts(lRange.Count - 1) As String
            For lIndex As Integer = 0 To lRange.Count - 1
                Dim lValue As Object = Nothing
                If If(abMax, lRange.GetMax(lIndex), lRange.GetMin(lIndex)).GetValue(lValue) Then lTexts(lIndex) = System.Convert.ToString(lValue, System.Globalization.CultureInfo.CurrentCulture)
            Next
            Return lTexts
        End Function

        ''' <summary>
        ''' True when the parameter has a range and the text's value lies outside it.
        ''' </summary>
        Public Function IsValueOutOfRange(ByVal astrValue As String) As Boolean
            Return Range.Count > 0 AndAlso Not Range.IsBetween(ParseEdit(astrValue))
        End Function

        ''' <summary>
        ''' The value of an edited text: in invariant notation, or the display name of an enumeration entry.
        ''' </summary>
        Private Function ParseEdit(ByVal astrValue As String) As Global.ICS.Libraries.ProcessModel.CProcessValue
            Dim lValue As New Global.ICS.Libraries.ProcessModel.CProcessValue(m_DataType)
            If lValue.SetConvertValue(astrValue) = Global.ICS.Libraries.Core.CVariantValue.eConvertValue.ENUM_NOT_FOUND Then Return GetClassRawValue(astrValue)
            Return lValue
        End Function

        ''' <summary>
        ''' True when the text is a number in XML notation.
        ''' </summary>
        Protected Shared Function IsXmlNumeric(ByVal astrValue As String) As Boolean
            Dim lValue As Double
            Return Double.TryParse(astrValue, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, lValue)
        End Function

#End Region

#Region " State and access "

        Public ReadOnly Property State() As CParameterState
            Get
                Return New CParameterState(Me)
            End Get
        End Property

        ''' <summary>
        ''' The error the last transaction left on the parameter; Nothing when there is none.
        ''' </summary>
        Friend m_ErrorCode As Global.ICS.Libraries.ProcessModel.CProcessTagErrorCode

        Public ReadOnly Property ErrorCode() As Global.ICS.Libraries.ProcessModel.CProcessTagErrorCode
            Get
                Return m_ErrorCode
            End Get
        End Property

        Public Sub ClearError()
            m_ErrorCode = Nothing
        End Sub

        ''' <summary>
        ''' The description marks the parameter NonPersistent="True" (not saved with the data set).
        ''' </summary>
        Public ReadOnly Property IsNonPersistent() As Boolean
            Get
                Return m_Desc IsNot Nothing AndAlso m_Desc.GetAttribute("NonPersistent") = "True"
            End Get
        End Property

        ''' <summary>
        ''' The description's Access holds R.
        ''' </summary>
        Public ReadOnly Property IsReadable() As Boolean
            Get
                Return m_Desc.GetAttribute("Access").Contains("R")
            End Get
        End Property

        ''' <summary>
        ''' The description's Access holds W and no state key is switched on (SetEnabled).
        ''' </summary>
        Public ReadOnly Property IsWriteable() As Boolean
            Get
                Return m_Desc.GetAttribute("Access").Contains("W") AndAlso m_EnabledKeys.Count = 0
            End Get
        End Property

        ''' <summary>
        ''' The description gives the parameter an Action: a GUI offers it as an action that writes
        ''' it into the device (DoParameterAction).
        ''' </summary>
        Public ReadOnly Property IsAction() As Boolean
            Get
                Return m_Desc.HasAttribute("Action")
            End Get
        End Property

        ''' <summary>
        ''' The description's Action is "Execute": the action runs at once, without a value being edited first.
        ''' </summary>
        Public ReadOnly Property IsExecute() As Boolean
            Get
                Return m_Desc.GetAttribute("Action") = "Execute"
            End Get
        End Property

        ''' <summary>
        ''' A state key is switched on (SetEnabled), e.g. the frame's LOCKED.
        ''' </summary>
        Friend ReadOnly Property IsLocked() As Boolean
            Get
                Return m_EnabledKeys.Count > 0
            End Get
        End Property

        ''' <summary>
        ''' As the last validation (Validate) found it.
        ''' </summary>
        Public ReadOnly Property IsInvalid() As Boolean
            Get
                Return m_bInvalid
            End Get
        End Property

        Public ReadOnly Property IsModified() As Boolean
            Get
                Return m_bModified
            End Get
        End Property

        Public ReadOnly Property IsInvalidModified() As Boolean
            Get
                Return IsModified AndAlso IsInvalid
            End Get
        End Property

        ''' <summary>
        ''' Invalid when the description gives a Range and the value lies outside it.
        ''' </summary>
        Friend Sub Validate()
            Dim lRange As Global.ICS.Libraries.ProcessModel.CProcessRange = Global.ICS.Libraries.ProcessModel.CProcessRange.Parse(m_Desc.GetAttribute("Range"), m_DataType)
            m_bInvalid = (lRange.Count > 0) AndAlso Not lRange.IsBetween(m_Value)
        End Sub

        ''' <summary>
        ''' Set while a GUI edits the parameter (DoPreEdit until DoPostEdit).
        ''' </summary>
        Public Property ProtectedByEdit() As Boolean

        Private ReadOnly m_EnabledKeys As New System.Collections.Generic.HashSet(Of String)

        ''' <summary>
        ''' Switches the state key (e.g. "LOCKED") on or off; while one is on, the parameter is not writeable.
        ''' </summary>
        Public Sub SetEnabled(ByVal astrKey As String, ByVal abEnabled As Boolean)
            If abEnabled Then m_EnabledKeys.Add(astrKey) Else m_EnabledKeys.Remove(astrKey)
        End Sub

        Public Function DoPreEdit(ByVal astrClient As String) As Boolean
            ProtectedByEdit = True
            Return True
        End Function

        Public Function DoPostEdit(ByVal astrClient As String) As Boolean
            ProtectedByEdit = False
            Return True
        End Function

        ''' <summary>
        ''' A GUI's edit: a text that gives no value, a value outside the range or not in the
        ''' enumeration is refused (the parameter is invalid, ErrorText the reason); any other
        ''' becomes the client's modified value.
        ''' </summary>
        Public Function EditValue(ByVal astrInvokeId As String, ByVal astrValue As String, ByVal aMirror As Global.MIDETRA.DTM.Model.DataServer.CMirror) As Boolean
            Dim lValue As Global.ICS.Libraries.ProcessModel.CProcessValue = ParseEdit(astrValue)
            Dim lRawValues() As Global.ICS.Libraries.ProcessModel.CProcessValue = Nothing
            m_strEditError = Nothing
            If lValue.IsEmpty Then
                m_strEditError = String.Format("'{0}' is no valid value.", astrValue)
            ElseIf Style = Global.MIDETRA.DTM.Model.DataBinding.ParameterStyle.Enumeration AndAlso Not Array.Exists(GetRawDispValuesOf(lRawValues), Function(aRaw) aRaw = lValue) Then
                m_strEditError = String.Format("'{0}' is not in the value list.", astrValue)
            ElseIf IsValueOutOfRange(astrValue) Then
                m_strEditError = String.Format("'{0}' is out of range {1}..{2}.", astrValue, RangeMinValues(0), RangeMaxValues(0))
            End If
            m_bInvalid = m_strEditError IsNot Nothing
            If m_bInvalid Then Return False
            Return SetValueModified(astrInvokeId, lValue)
        End Function

        ''' <summary>
        ''' Why the last edit was refused (ErrorText while no transaction error is left); Nothing after an accepted one.
        ''' </summary>
        Private m_strEditError As String

        Private Function GetRawDispValuesOf(ByRef aRawValues() As Global.ICS.Libraries.ProcessModel.CProcessValue) As Global.ICS.Libraries.ProcessModel.CProcessValue()
            GetRawDispValues(aRawValues)
            Return aRawValues
        End Function

        ''' <summary>
        ''' The private function that the description's View attribute names; Nothing without it.
        ''' </summary>
        Public Function GetExternalControlDepend() As Global.MIDETRA.DTM.Model.PrivateFunctions.CFunctionDepend
            If Not m_Desc.HasAttribute("View") Then Return Nothing
            Return New Global.MIDETRA.DTM.Model.PrivateFunctions.CFunctionDepend(m_Desc.GetAttribute("View"))
        End Function

#End Region

#Region " Icons and trace "

        ''' <summary>
        ''' The description's Icon, an ID of the icon list (ICONLIST); -1 without one.
        ''' </summary>
        Public ReadOnly Property IconIndex() As Integer
            Get
                Return IconOf(m_Desc)
            End Get
        End Property

        ''' <summary>
        ''' The Icon of the Enum entry of the value; -1 when it has none.
        ''' </summary>
        Public ReadOnly Property ValueIconIndex() As Integer
            Get
                Dim lObject As Object = Nothing
                If Not GetValue(lObject) Then Return -1
                Dim lEnum As System.Xml.XmlElement = EnumEntryOf(System.Convert.ToString(lObject, System.Globalization.CultureInfo.InvariantCulture))
                If lEnum Is Nothing Then Return -1
                Return IconOf(lEnum)
            End Get
        End Property

        Private Shared Function IconOf(ByVal aDesc As System.Xml.XmlElement) As Integer
            Dim lnIcon As Integer
            If Not Integer.TryParse(aDesc.GetAttribute("Icon"), lnIcon) Then Return -1
            Return lnIcon
        End Function

        ''' <summary>
        ''' The event log of the parameter's mirror; Nothing without one.
        ''' </summary>
        Public ReadOnly Property EventLog() As Global.ICS.Libraries.EventLog.IEventLog
            Get
                Dim lMirror As Global.MIDETRA.DTM.Model.DataServer.CMirror = TryCast(m_GlobalData, Global.MIDETRA.DTM.Model.DataServer.CMirror)
                If lMirror Is Nothing Then Return Nothing
                Return lMirror.EventLog
            End Get
        End Property

#End Region

#Region " Cloning "

        Public Overridable Function SelfClone(ByVal aProvider As Global.ICS.Libraries.Core.ICloneProvider) As Global.ICS.Libraries.Core.ICloneSource Implements Global.ICS.Libraries.Core.ICloneSource.SelfClone
            Return New CParameter(Me, aProvider)
        End Function

        ''' <summary>
        ''' A parameter is cloned at once; there is no interrupted clone to resume.
        ''' </summary>
        Public Function [Resume](ByVal aReEntryPoint As Global.ICS.Libraries.Core.ICloneReEntryPoint, ByVal aOriginal As Global.ICS.Libraries.Core.ICloneSource, ByVal aProvider As Global.ICS.Libraries.Core.ICloneProvider) As Boolean Implements Global.ICS.Libraries.Core.ICloneSource.Resume
            Return False
        End Function

#End Region

    End Class

End Namespace
