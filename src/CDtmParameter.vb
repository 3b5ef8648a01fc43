' Adapts a runtime parameter for exchange as FDT-style XML, through a property bag and through a
' GUI. WriteToDtmVariable, WriteToDtmItem and WriteToDocVariable write values as a Variant,
' Display or documentation node using the server context's XmlHelpers. ReadFromDtmVariable,
' ReadFromDtmItem and CompareDtmVariable read the same node shapes back, and every read goes
' through ValueFromString into the Value setter. GetSimpleDatatypeXMLElements maps a semantic type
' to one element and attribute, and both the read and write sides use it. The server context given
' at construction supplies the XML helpers, the FDT version, logging and the client key, so the
' XML, audit and Value-setter paths depend on it being set; most IGUIParameter members forward to
' the base class.
Imports System.Globalization
Imports System.Xml

Imports MIDETRA.DTM.Model.DataBinding
Imports MIDETRA.DTM.Model.DataModel
Imports MIDETRA.DTM.FDT.Runtime
Imports MIDETRA.DTM.FDT.Runtime.Comm
Imports ICS.Libraries.Core
Imports ICS.Libraries.ProcessModel
Imports ICS.Libraries.EventLog
Imports MIDETRA.DTM.GUI.Interface.Remoting

''' <summary>
''' Layers FDT XML, property-bag persistence, auditing and GUI access over CParameter; the name/type
''' constructor is the one that supplies the server context the XML members use.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class CDtmParameter
	Inherits CParameter
	Implements IRTParameter2
	Implements IGUIParameter


#Region "Variables"
	''' <summary>
	''' Suffix added to the "block.name" key so a value's timestamp is stored beside it in the
	''' property bag, e.g. "Blk1.Temp" and "Blk1.Temp.UTC".
	''' </summary>
	Private Const TimeStampPostfix As String = ".UTC"
	''' <summary>
	''' Source of XmlHelpers, the FDT version, the client key and error logging; it stays Nothing
	''' when the transaction-id constructor is used.
	''' </summary>
	Private m_DtmServerContext As CDtmServerContext = Nothing
  ''' <summary>
  ''' Shared range A..Z that IsUpperCase uses to test each string range bound.
  ''' </summary>
  Private Shared ReadOnly m_UpperCase As CProcessRange = CProcessRange.Parse("A..Z", TypeCode.String)
#End Region

#Region "Constructors"
	''' <summary>
	''' Leaves the server context Nothing, yet the XML, audit and Value-setter members dereference
	''' it.
	''' </summary>
	Public Sub New(ByVal aTransId As IProcessTransId)
		MyBase.New(aTransId)
	End Sub

	Public Sub New(ByVal astrName As String, _
							  ByVal aDataType As TypeCode, _
							  ByVal aDtmServerContext As CDtmServerContext, _
							  ByVal aGlobalData As IMirrorGlobalData)
		MyBase.New(astrName, aDataType, aGlobalData)
		m_DtmServerContext = aDtmServerContext
	End Sub

	''' <summary>
	''' Clone constructor used by SelfClone; the server context is taken from the provider's
	''' SelfCloneOf, so the clone refers to whatever the provider maps the original context to.
	''' </summary>
	Protected Sub New(ByVal aParam As CDtmParameter, ByVal aProvider As ICloneProvider)
		MyBase.New(aParam, aProvider)
		m_DtmServerContext = CType(aProvider.SelfCloneOf(aParam.m_DtmServerContext), _
															 CDtmServerContext)
	End Sub
#End Region

#Region "Privates"

	''' <summary>
	''' Builds the display text for documentation: bitfields become a checkbox list of their named
	''' bits, and all other styles return Value as text.
	''' </summary>
	Private Function DocValue() As String
		If Style = ParameterStyle.Bitfield Then
			Dim lstrBitValueList() As String = Me.ValueList
			Dim llngBitValue As Long = 0
			' Bits are read only when Value is an Int64; any other type leaves every entry shown
			' unchecked.
			If Convert.GetTypeCode(Me.Value) = TypeCode.Int64 Then
				llngBitValue = CLng(Value)
			End If

			Dim lstrDocValue As String = String.Empty
			Dim llngBitMask As Long = 0
			For lintIndexValueList As Integer = LBound(lstrBitValueList) To UBound(lstrBitValueList)
				llngBitMask = 0
				' Indices 0 to 62 map to powers of two, and index 63 uses Int64.MinValue because
				' 2^63 does not fit in a Long. Indices above 63 keep mask 0 and are skipped.
				If lintIndexValueList >= 0 And lintIndexValueList < 63 Then
					llngBitMask = CLng(2 ^ lintIndexValueList)
				ElseIf lintIndexValueList = 63 Then
					llngBitMask = Int64.MinValue
				End If

				' Empty names are skipped, so only named bits appear. For example, names {A, "",
				' C} with value 5 give "[x] A, [x] C", and with value 1 they give "[x] A, [ ] C".
				If llngBitMask <> 0 And Not lstrBitValueList(lintIndexValueList) = String.Empty Then
					If Len(lstrDocValue) > 0 Then
						lstrDocValue &= ", "
					End If
					If (llngBitValue And llngBitMask) Then
						lstrDocValue &= "[x] " & lstrBitValueList(lintIndexValueList)
					Else
						lstrDocValue &= "[ ] " & lstrBitValueList(lintIndexValueList)
					End If
				End If
			Next
			DocValue = lstrDocValue
		Else
			' Non-bitfield parameters return Value as is, converted implicitly to String.
			DocValue = Me.Value
		End If
	End Function

	'------------------------------------------------------------------------------------------
	Private Function WriteToVariantNode(ByVal aDOMNode As XmlElement) As Boolean

		' Builds the Variant payload: a dataType attribute, then either one simple element holding
		' the value as an attribute or an enumerator structure. It returns False for a semantic
		' type that is neither simple nor an enumerator, or for an enumerator type that disagrees
		' with the style; by then dataType has already been added to aDOMNode.
		With m_DtmServerContext.XmlHelpers
			.AddAttribute("dataType", Me.Semantic.Type, aDOMNode)

			'...value
			Dim lVarValue As Object = Nothing
			Me.GetValue(lVarValue)
			Dim lstrXmlNodeName As String = String.Empty
			Dim lstrXmlAttrName As String = String.Empty
			If GetSimpleDatatypeXMLElements(Me.Semantic.Type, lstrXmlNodeName, lstrXmlAttrName) Then
				Dim lVariableNode As XmlElement = .AddElement(lstrXmlNodeName, aDOMNode, "x-schema:FDTDataTypesSchema.xml")
				' String values of time types are parsed with the invariant culture and converted
				' to UTC before ValueToString, matching the UTC parse in GetValueFromVariantNode.
				If (lstrXmlNodeName = "fdt:TimeData" AndAlso TypeOf (lVarValue) Is String) Then
					Dim ldatTimeValue As DateTime = Convert.ToDateTime(lVarValue.ToString, CultureInfo.InvariantCulture)
					lVarValue = ldatTimeValue.ToUniversalTime
				End If
				.AddAttribute(lstrXmlAttrName, .ValueToString(lVarValue), lVariableNode)
			ElseIf Me.Semantic.Type = "bitEnumerator" Or Me.Semantic.Type = "enumerator" Then
				Dim lblnIsBitEnum = (Me.Semantic.Type = "bitEnumerator")
				' Rejects a mismatch: bitEnumerator requires Bitfield style and enumerator
				' requires Enumeration style. Any other pairing logs semantic_datatype_not_match
				' and writes no enumerator nodes.
				If (lblnIsBitEnum Xor Me.Style = ParameterStyle.Bitfield) Or _
						 (Not lblnIsBitEnum Xor Me.Style = ParameterStyle.Enumeration) Then
					m_DtmServerContext.LogErrorMessage(String.Format(m_DtmServerContext.GetRuntimeDictionaryMessage("semantic_datatype_not_match"), FullName))
					Return False
				End If

				' The prefix switches element names, giving BitEnumeratorVariable/BitVariable for
				' bit enumerators and EnumeratorVariable/Variable otherwise.
				Dim lstrBitPrefix As String = CStr(IIf(lblnIsBitEnum, "Bit", ""))

				Dim lEnumeratorEntry As XmlElement
				Dim lEnumeratorVariableNode As XmlElement = .AddElement(lstrBitPrefix & "EnumeratorVariable", aDOMNode, "x-schema:FDTDataTypesSchema.xml")
				Dim lVariableNode As XmlElement = .AddElement(lstrBitPrefix & "Variable", lEnumeratorVariableNode, "x-schema:FDTDataTypesSchema.xml")
				' The selected entry carries the raw value as index and the display text as name.
				' WriteEnumeratorEntries then appends every possible entry under the outer
				' enumerator node.
				lEnumeratorEntry = .AddElement("EnumeratorEntry", lVariableNode, "x-schema:FDTDataTypesSchema.xml")
				.AddAttribute("index", .ValueToString(lVarValue), lEnumeratorEntry)
				.AddAttribute("name", GetClassDisplayValue(), lEnumeratorEntry)

				WriteEnumeratorEntries(lEnumeratorVariableNode)
			Else
				Return False
			End If
		End With
    Return True
	End Function

	'------------------------------------------------------------------------------------------
	Private Function ReadFromVariantNode(ByVal aDOMNode As XmlElement) As Boolean
		Dim lstrValue As String = String.Empty
		ReadFromVariantNode = GetValueFromVariantNode(aDOMNode, lstrValue)
		If ReadFromVariantNode Then
			ValueFromString(lstrValue)
		End If
	End Function
	'------------------------------------------------------------------------------------------
	Private Function GetValueFromVariantNode(ByVal aDOMNode As XmlElement, _
																					 ByRef aValue As String) As Boolean
		' Extracts the variant's value as text without touching the parameter, so
		' CompareDtmVariable can reuse it. aValue is reset first, so it is empty on every False
		' return.
		aValue = String.Empty

		Dim lstrVariantDataType As String
		With m_DtmServerContext.XmlHelpers
			lstrVariantDataType = .ReadAttribute("dataType", aDOMNode, _
																					 "x-schema:FDTDataTypesSchema.xml")
			' The node's dataType must equal the semantic type exactly, so a variant written for
			' another type is rejected.
			If lstrVariantDataType <> Me.Semantic.Type Then Return False

			Dim lstrXmlNodeName As String = String.Empty
			Dim lstrXmlAttrName As String = String.Empty
			If GetSimpleDatatypeXMLElements(Me.Semantic.Type, lstrXmlNodeName, lstrXmlAttrName) Then
				Dim lVariableNode As XmlNode = .SelectSingleNode(aDOMNode, lstrXmlNodeName)
				aValue = .ReadAttribute(lstrXmlAttrName, lVariableNode)

        If (lstrXmlNodeName = "fdt:TimeData") Then
          ' Parsed with the invariant culture and kept in UTC, as the write side wrote it, then
          ' re-emitted in the RFC1123 pattern (GMT) with the invariant culture.
          Dim ldatTimeValue As DateTime = DateTime.Parse(aValue, CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal)
          aValue = ldatTimeValue.ToString(DateTimeFormatInfo.CurrentInfo.RFC1123Pattern, CultureInfo.InvariantCulture)
        End If

			ElseIf Me.Semantic.Type = "bitEnumerator" Or Me.Semantic.Type = "enumerator" Then
				Dim lblnIsBitEnum = (Me.Semantic.Type = "bitEnumerator")
				If (lblnIsBitEnum Xor Me.Style = ParameterStyle.Bitfield) Or _
						 (Not lblnIsBitEnum Xor Me.Style = ParameterStyle.Enumeration) Then
					m_DtmServerContext.LogErrorMessage(String.Format(m_DtmServerContext.GetRuntimeDictionaryMessage("semantic_datatype_not_match"), FullName))
					Return False
				End If

				Dim lstrBitPrefix As String = CStr(IIf(lblnIsBitEnum, "Bit", ""))
				' For enumerators the raw index of the selected entry is returned, not its name;
				' ValueFromString later converts that index into the value.
				Dim lEnumeratorEntryNode As XmlNode = .SelectSingleNode(aDOMNode, "fdt:" & lstrBitPrefix & "EnumeratorVariable/fdt:" & lstrBitPrefix & _
																 "Variable/fdt:EnumeratorEntry")
				aValue = .ReadAttribute("index", lEnumeratorEntryNode)
			Else
				Return False
			End If
		End With
    Return True
	End Function
	'------------------------------------------------------------------------------------------
	Private Function WriteRanges(ByVal aDOMNode As XmlElement, ByVal bItemListRanges As Boolean) As Boolean
		'we dont support ranges not associated with numeric variables
		'at the moment.
		Dim lintRangeCount As Integer = Me.RangeCount
		' Writes nothing and returns False when there are no ranges, for Enumeration and Bitfield
		' styles, and for non-numeric single values. Other styles fall through to the loop.
		If lintRangeCount <= 0 Then Return False

		Select Case Style
			Case ParameterStyle.Enumeration, ParameterStyle.Bitfield
				Return False 'ranges exist only in single value

			Case ParameterStyle.SingleValue
				If Not IsNumeric Then Return False 'string data type has no ranges

		End Select

    With m_DtmServerContext.XmlHelpers
      'CHANGE_0109716
      'Ranges are exported in a different way for FDT121
      Dim supports121 As Boolean = m_DtmServerContext.RTContext.DtmInterface.DtmFdtVersion.Includes(CRTFdtVersionInfo.FdtVersion121)

      ' Both arrays are indexed from 0 to RangeCount - 1, so each must hold at least RangeCount
      ' entries.
      Dim lstrRangeMinValue() As String = Me.RangeMinValues
      Dim lstrRangeMaxValue() As String = Me.RangeMaxValues

      Dim lDOMRangeNode As XmlElement
      ' bItemListRanges selects the item-info form (RangeDescriptions, RangeDescription and the
      ' ...RangeDescription elements in the parent's namespace). Otherwise it uses the variable
      ' form (Ranges, Range, LowerRange and UpperRange in the data types schema).
      If bItemListRanges Then
        lDOMRangeNode = .AddElement("RangeDescriptions", aDOMNode, aDOMNode.NamespaceURI)
      Else
        lDOMRangeNode = .AddElement("Ranges", aDOMNode, "x-schema:FDTDataTypesSchema.xml")
      End If

      For lIndex As Integer = 0 To lintRangeCount - 1
				Dim ldomRange As XmlElement
				If bItemListRanges Then
					ldomRange = .AddElement("RangeDescription", lDOMRangeNode, aDOMNode.NamespaceURI)
				Else
					ldomRange = .AddElement("Range", lDOMRangeNode, "x-schema:FDTDataTypesSchema.xml")
				End If

				Dim ldomLowerRange As XmlElement
				If bItemListRanges Then
					ldomLowerRange = .AddElement("LowerRangeDescription", ldomRange, aDOMNode.NamespaceURI)
				Else
					ldomLowerRange = .AddElement("LowerRange", ldomRange, "x-schema:FDTDataTypesSchema.xml")
				End If
				Dim lstrMinValue As String = lstrRangeMinValue(lIndex)
				' A Nothing bound leaves the LowerRange element without content.
				If Not lstrMinValue Is Nothing Then
					If IsNumeric Then
						' Swaps the current culture's decimal separator for the invariant one, so
						' "12,5" under a comma culture becomes "12.5" and can pass IsXmlNumeric.
						lstrMinValue = lstrMinValue.Replace(CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator, _
                                                (CultureInfo.InvariantCulture.NumberFormat.NumberDecimalSeparator))
					Else
						'as a exception for all string data types, the range is not 
						'exported as a string but as a number. We have to be sure to
						'just export the first char
            lstrMinValue = Asc(lstrMinValue).ToString()
					End If
					' Only bounds that pass IsXmlNumeric become NumberData. Non-numeric parameters
					' reach this point only for styles other than the three checked above, and
					' there Asc turns "A" into "65".
					If IsXmlNumeric(lstrMinValue) Then
            Dim ldomLowerBound As XmlElement = .AddElement("NumberData", ldomLowerRange, "x-schema:FDTDataTypesSchema.xml")
            .AddAttribute("number", lstrMinValue, ldomLowerBound, "x-schema:FDTDataTypesSchema.xml")
          ElseIf supports121 Then
            Dim ldomLowerBound As XmlElement = .AddElement("StringData", ldomLowerRange, "x-schema:FDTDataTypesSchema.xml")
            .AddAttribute("string", lstrMinValue, ldomLowerBound, "x-schema:FDTDataTypesSchema.xml")
          End If
        End If

				Dim ldomUpperRange As XmlElement
				If bItemListRanges Then
					ldomUpperRange = .AddElement("UpperRangeDescription", ldomRange, aDOMNode.NamespaceURI)
				Else
					ldomUpperRange = .AddElement("UpperRange", ldomRange, "x-schema:FDTDataTypesSchema.xml")
				End If
				Dim lstrMaxValue As String = lstrRangeMaxValue(lIndex)
				' The upper bound uses the same separator or Asc conversion and the same
				' NumberData/StringData choice as the lower bound.
				If Not lstrMaxValue Is Nothing Then
					If IsNumeric Then
            lstrMaxValue = lstrMaxValue.Replace(CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator, _
                                                (CultureInfo.InvariantCulture.NumberFormat.NumberDecimalSeparator))
					Else
						'as a exception for all string data types, the range is not 
						'exported as a string but as a number. We have to be sure to
						'just export the first char
            lstrMaxValue = Asc(lstrMaxValue).ToString()
          End If
					If IsXmlNumeric(lstrMaxValue) Then
            Dim ldomUpperBound As XmlElement = .AddElement("NumberData", ldomUpperRange, "x-schema:FDTDataTypesSchema.xml")
            .AddAttribute("number", lstrMaxValue, ldomUpperBound, "x-schema:FDTDataTypesSchema.xml")
          ElseIf supports121 Then
            Dim ldomUpperBound As XmlElement = .AddElement("StringData", ldomUpperRange, "x-schema:FDTDataTypesSchema.xml")
            .AddAttribute("string", lstrMaxValue, ldomUpperBound, "x-schema:FDTDataTypesSchema.xml")
          End If
        End If
      Next
    End With
    Return True
  End Function
  '------------------------------------------------------------------------------------------
  Private Function WriteEnumeratorEntries(ByVal aDOMNode As XmlElement) As Boolean
    ' Lists every possible enumerator entry under BitEnumeratorEntries for bitfields and under
    ' EnumeratorEntries for every other style.
    With m_DtmServerContext.XmlHelpers
      Dim ldomEnumNode As XmlElement
      If Me.Style = ParameterStyle.Bitfield Then
        ldomEnumNode = .AddElement("BitEnumeratorEntries", aDOMNode, "x-schema:FDTDataTypesSchema.xml")
      Else
        ldomEnumNode = .AddElement("EnumeratorEntries", aDOMNode, "x-schema:FDTDataTypesSchema.xml")
      End If

      Dim laRawVals() As CProcessValue = Nothing
      ' GetRawDispValues returns the display texts and fills laRawVals in parallel. A Nothing
      ' display array leaves the list element empty.
      Dim larrDisplayValue() As String = Me.GetRawDispValues(laRawVals)
      If Not larrDisplayValue Is Nothing Then
        For lEnumIndex As Integer = 0 To larrDisplayValue.Length - 1
          ' Entries without a raw value are skipped, so each written entry pairs a raw value as
          ' index with its display text as name, e.g. raw 2 and text "Auto" give index="2"
          ' name="Auto".
          If laRawVals(lEnumIndex) IsNot Nothing Then
            Dim ldomEnumEntry As XmlElement = .AddElement("EnumeratorEntry", ldomEnumNode, "x-schema:FDTDataTypesSchema.xml")

            Dim ldwIndex As Object = Nothing
            laRawVals(lEnumIndex).GetValue(ldwIndex)
            .AddAttribute("index", .ValueToString(ldwIndex), ldomEnumEntry)
            .AddAttribute("name", larrDisplayValue(lEnumIndex), ldomEnumEntry)
          End If
        Next
      End If
    End With
  End Function
  '------------------------------------------------------------------------------------------
  Private Function GetSimpleDatatypeXMLElements(ByVal aDatatype As String, _
                                                ByRef aNodeName As String, _
                                                ByRef aAttrName As String) As Boolean
    ' Case-sensitive lookup shared by the read and write paths so both use the same element and
    ' attribute. Enumerator types and any unlisted type return False and leave the ByRef names
    ' untouched.
    Select Case aDatatype
      Case "ascii", "packedAscii", "password", "bitString", "hexString"
        aNodeName = "fdt:StringData"
        aAttrName = "string"

        Return True

      Case "byte", "float", "double", "int", "unsigned", "index"
        aNodeName = "fdt:NumberData"
        aAttrName = "number"

        Return True

      Case "date", "time", "dateAndTime", "duration", "uinttime64", "uuid", _
           "uinttime", "tta_utc_stamp"
        aNodeName = "fdt:TimeData"
        aAttrName = "time"

        Return True

      Case "binary", "dtmSpecific"
        aNodeName = "fdt:BinaryVariable"
        aAttrName = "binData"

        Return True

      Case Else
        Return False

    End Select
  End Function
#End Region

	''' <summary>
	''' Restores the value stored under "block.name", e.g. "Blk1.Temp", together with its timestamp
	''' from "Blk1.Temp.UTC". Non-persistent parameters are skipped with False.
	''' </summary>
	Public Function ReadFromPropBag(ByVal astrBlockName As String, _
																	ByVal aPropBag As CRTPropertyBag) As Boolean Implements IRTParameter2.ReadFromPropBag
		If IsNonPersistent Then Return False

		Try
			Dim lstrTagname As String = astrBlockName.ToString & "." & Me.Name
			Dim lobjTagValue As Object = aPropBag.ReadProperty(lstrTagname, Nothing)
			' A missing entry is only traced; the value stays unchanged and the method returns
			' False.
			If (lobjTagValue Is Nothing) Then
				CTraceLog.TraceCC(EventLog, "Incident loading persistent data: parameter {0} not found, value is not changed.", lstrTagname)
			Else
				Dim lProcValue As New CProcessValue(lobjTagValue)
        Dim lObjTS As Object = aPropBag.ReadProperty(lstrTagname & TimeStampPostfix, Nothing)
        ' The timestamp is applied only when the bag holds a DateTime; otherwise the new
        ' CProcessValue keeps its own.
        If (TypeOf (lObjTS) Is DateTime) Then
          lProcValue.TimeStamp = CDate(lObjTS)
        End If
				' After the value is set, any error is cleared and the source becomes External.
				SetValue(lProcValue, True)
				ClearError()
				ParameterSource = ParameterSource.External

				Return True
			End If
		Catch ex As Exception
			CTraceLog.TraceErrorExceptionCC(EventLog, ex)
		End Try
		Return False
	End Function

	''' <summary>
	''' Counterpart of ReadFromPropBag that writes the same two keys. It returns False for
	''' non-persistent parameters and empty values, and traces exceptions instead of throwing.
	''' </summary>
	Public Function WriteToPropBag(ByVal astrBlockName As String, _
	ByVal aHistory As IProcessHistory, _
	ByVal aPropBag As CRTPropertyBag) As Boolean Implements IRTParameter2.WriteToPropBag
		If IsNonPersistent Then Return False
		Try
      Dim lProcValue As CProcessValue = GetValue(CProcessHistoryClient.AnyClient, aHistory)
			Dim lstrTagname As String = astrBlockName & "." & Me.Name
      If (lProcValue.IsEmpty) Then
        CTraceLog.TraceWarningCC(EventLog, "Error writing parameter {0}: type is empty", lstrTagname)
        Return False
      End If
			Dim lVarValue As Object = Nothing
			If (lProcValue.GetValue(lVarValue)) Then
				aPropBag.WriteProperty(lstrTagname, lVarValue)
        ' The timestamp goes under the ".UTC" key that ReadFromPropBag reads back.
        aPropBag.WriteProperty(lstrTagname & TimeStampPostfix, lProcValue.TimeStamp, New Date())
				ParameterSource = ParameterSource.External

        Return True
			End If
		Catch ex As Exception
			CTraceLog.TraceErrorExceptionCC(EventLog, ex)
		End Try
		Return False
	End Function

	''' <summary>
	''' Adds an audit event when the base state is changed and the value seen through aOriginator
	''' and aHistory differs from the base's current value.
	''' </summary>
	Public Function Audit(ByVal aOriginator As IHistoryLinkOriginator, _
	ByVal aHistory As IProcessHistory, _
	ByVal aAudit As ArrayList) As Boolean Implements IRTParameter2.Audit
		Try
			Dim lProcVal As CProcessValue = GetValue(aOriginator, aHistory)
			Dim lProcLastWrite As CProcessValue = MyBase.Value

      If (lProcVal.IsEmpty) Then
        CTraceLog.TraceWarningCC(EventLog, "Error parameter {0}: type is empty", Name)
        Return False
      End If

			' Both conditions must hold; an unchanged state or equal values add nothing and return
			' False.
			If MyBase.State.IsChanged AndAlso (lProcVal <> lProcLastWrite) Then
				Dim lRTAuditTrailVarEvent As New CRTAuditTrail.CRTAuditTrailVariableEvent(FullName, CRTAuditTrail.RTAuditTrailEventTarget.Variable)
				Dim lVarValue As Object = Nothing
				With m_DtmServerContext.XmlHelpers
					lProcVal.GetValue(lVarValue)
					' OldValue comes from the history value and NewValue from the base value, both
					' rendered with ValueToString.
					lRTAuditTrailVarEvent.OldValue = .ValueToString(lVarValue)
					lProcLastWrite.GetValue(lVarValue)
					lRTAuditTrailVarEvent.NewValue = .ValueToString(lVarValue)
				End With
				aAudit.Add(lRTAuditTrailVarEvent)

				Return True
			End If
		Catch ex As Exception
			CTraceLog.TraceErrorExceptionCC(EventLog, ex)
		End Try
		Return False
  End Function

	''' <summary>
	''' Locking goes through the base's enable mechanism under the "LOCKED" key.
	''' </summary>
	Public Sub SetLocked(ByVal aLocked As Boolean) Implements IRTParameter2.SetLocked
		SetEnabled("LOCKED", aLocked)
	End Sub

#Region "IParameterEx"

	''' <summary>
	''' Returns the plain Name, which is used in log and exception texts.
	''' </summary>
	Public ReadOnly Property FullName() As String Implements IRTParameter2.FullName
		Get
      Return Name
		End Get
	End Property

	Public Overrides ReadOnly Property Label() As String Implements IGUIParameter.Label, IRTParameter2.Label
		Get
      Return MyBase.Label
		End Get
	End Property

  ''' <summary>
  ''' The getter reads through GetValue; the setter routes the value by client key and clears any
  ''' error afterwards.
  ''' </summary>
  Public Property Value As Object Implements IRTParameter2.Value
    Get
      Dim lVarValue As Object = Nothing
      GetValue(lVarValue)
      Return lVarValue
    End Get
    Set(ByVal Value As Object)
      Dim lProcValue As CProcessValue
      ' A CProcessValue is taken as is; anything else is wrapped with this parameter's DataType.
      If TypeOf (Value) Is CProcessValue Then
        lProcValue = CType(Value, CProcessValue)
      Else
        lProcValue = New CProcessValue(Value, DataType)
      End If
      Dim lClientKey As String = m_DtmServerContext.ClientKey
      ' With no client key the value is set directly; with one, it is recorded as a modification
      ' for that client via SetValueModified.
      If lClientKey = String.Empty Then
        SetValue(lProcValue)
      Else
        SetValueModified(lClientKey, lProcValue)
      End If
      ClearError()
    End Set
  End Property

	Public ReadOnly Property IsDirectory() As Boolean Implements IRTParameter2.IsDirectory
		Get
      Return False
		End Get
	End Property

  ''' <summary>
  ''' Converts text into a value of this parameter's DataType and stores it, falling back to a
  ''' raw-value lookup for unknown enumerator names.
  ''' </summary>
  Public Sub ValueFromString(ByVal aValue As String)
    Dim lValue As New CProcessValue(DataType)
    Dim lResult As CVariantValue.eConvertValue = lValue.SetConvertValue(aValue)
    ' When the text is not a known enumerator name, it is looked up as a class raw value, and a
    ' hit replaces the converted value. For any other result, the value left by SetConvertValue is
    ' used.
    If (lResult = CVariantValue.eConvertValue.ENUM_NOT_FOUND) Then
			Dim lRawValue As CProcessValue = GetClassRawValue(aValue)
			If (lRawValue IsNot CProcessValue.Empty) Then
				lValue = lRawValue
				lResult = CVariantValue.eConvertValue.RAW_CHANGED
			End If
		End If
		' Assigning through Value applies the setter's client-key rule.
		Value = lValue
	End Sub

#End Region

#Region "IRTParameter2"
	''' <summary>
	''' Reads the value from a DTM variable node, preferring Value/Variant and falling back to the
	''' string attribute of Value/Display.
	''' </summary>
	Public Function ReadFromDtmVariable(ByVal aDOMNode As System.Xml.XmlElement) As Boolean Implements IRTParameter2.ReadFromDtmVariable
		Dim lobjException As Exception = Nothing
		Try
			With m_DtmServerContext.XmlHelpers
				Dim nsm As XmlNamespaceManager = .GetFdtNamespaceManager(aDOMNode.OwnerDocument)
				' The first lookup only tests whether a Variant child exists; the second fetches
				' it.
				If (.SelectSingleNode(aDOMNode, "fdt:Value/fdt:Variant", nsm, False) IsNot Nothing) Then
					Dim ldomVariantNode As XmlElement = CType(.SelectSingleNode(aDOMNode, "fdt:Value/fdt:Variant", nsm), XmlElement)
          ' A rejected variant returns False before the data state is changed.
          If (Not ReadFromVariantNode(ldomVariantNode)) Then
            Return False
          End If
				Else
					Dim ldomDisplayNode As XmlNode = .SelectSingleNode(aDOMNode, "fdt:Value/fdt:Display", nsm)
					Me.ValueFromString(.ReadAttribute("string", ldomDisplayNode))
				End If
			End With
			' A successful read marks the server's data state Persistent.
			m_DtmServerContext.DtmDataState.DataPersistState = IRTPersist.RTDataPersistState.Persistent
		Catch loex As InvalidCastException
			lobjException = loex
		Catch loex As ArithmeticException
			lobjException = loex
		End Try
		' Cast and arithmetic failures are rethrown as CRTXmlException naming the parameter; other
		' exceptions propagate unchanged.
		If (lobjException IsNot Nothing) Then
			Throw New CRTXmlHelpers.CRTXmlException("Cannot convert value for parameter '" & FullName & "' from DTM node.", lobjException)
		End If
		Return True
	End Function

	''' <summary>
	''' Writes the documentation view: label, display text, help, status flag, an optional unit and
	''' the variable-form ranges. Bitfields get the checkbox list built by DocValue.
	''' </summary>
	Public Function WriteToDocVariable(ByVal aDOMNode As System.Xml.XmlElement) As Boolean Implements IRTParameter2.WriteToDocVariable
		With m_DtmServerContext.XmlHelpers
			.AddAttribute("name", Me.Label, aDOMNode, "x-schema:FDTDataTypesSchema.xml")

			.AddAttribute("display", DocValue(), aDOMNode, "x-schema:FDTDataTypesSchema.xml")

			.AddAttribute("descriptor", Me.Help, aDOMNode, "x-schema:FDTDataTypesSchema.xml")

			'...status flag
			Dim lstrStatusFlag As String = "ok"
			' statusFlag is "invalid" when IsInvalidModified is set, otherwise "ok".
			If Me.IsInvalidModified Then lstrStatusFlag = "invalid"
			.AddAttribute("statusFlag", lstrStatusFlag, aDOMNode, "x-schema:FDTDataTypesSchema.xml")

			'...show the unit attached to the parameter
			'outside the terminal
			If Not Me.Unit Is Nothing AndAlso Not Me.Unit.Equals(String.Empty) Then
				' The unit is written as a one-entry enumerator with index 1 and a blank
				' descriptor.
				Dim ldomDisplayUnit As XmlElement = .AddElement("Unit", aDOMNode)
				Dim ldomEnumVariable As XmlElement = .AddElement("EnumeratorVariable", ldomDisplayUnit)
				Dim ldomVariable As XmlElement = .AddElement("Variable", ldomEnumVariable)
				Dim ldomEnumEntry As XmlElement = .AddElement("EnumeratorEntry", ldomVariable)
				.AddAttribute("index", 1, ldomEnumEntry, "x-schema:FDTDataTypesSchema.xml")
				.AddAttribute("name", Me.Unit, ldomEnumEntry, "x-schema:FDTDataTypesSchema.xml")
				.AddAttribute("descriptor", " ", ldomEnumEntry, "x-schema:FDTDataTypesSchema.xml")
			End If

			' The WriteRanges result is not checked, so a parameter without ranges still returns
			' True.
			WriteRanges(aDOMNode, False)
			Return True
		End With

	End Function

	''' <summary>
	''' Writes semantic information and the value under Value. The value is a Variant when the FDT
	''' version, the semantic type and writeability allow it, and a Display string otherwise.
	''' </summary>
	Public Function WriteToDtmVariable(ByVal aDOMNode As XmlElement) As Boolean Implements IRTParameter2.WriteToDtmVariable

		Dim l_bWriteAsVariant As Boolean = False

		With m_DtmServerContext.XmlHelpers
			If (Me.Semantic IsNot Nothing) Then
				'...semantic information
        Dim supports121 As Boolean = m_DtmServerContext.RTContext.DtmInterface.DtmFdtVersion.Includes(CRTFdtVersionInfo.FdtVersion121)
        ' Semantic information, and with it the variant form, is written only when the DTM
        ' supports FDT 1.2.1. Only domains with a non-empty semantic id get a SemanticInformation
        ' element.
        If supports121 Then
          For Each domain As String In Me.Semantic.Domains
            If Me.Semantic.DomainValue(domain) <> String.Empty Then
              Dim ldomSemantic As XmlElement = .AddElement("SemanticInformation", aDOMNode)
              .AddAttribute("applicationDomain", domain, ldomSemantic)
              .AddAttribute("semanticId", Me.Semantic.DomainValue(domain), ldomSemantic)
            End If
          Next
          ' The variant form also needs a non-empty semantic type.
          l_bWriteAsVariant = (Me.Semantic.Type <> String.Empty)
        End If
      End If

      Dim ldomValue As XmlElement = .AddElement("Value", aDOMNode)
			' Read-only parameters, and every case without the variant form, fall back to Display
			' with the value rendered by ValueToString.
			If (l_bWriteAsVariant AndAlso Me.IsWriteable) Then
        '...value as a variant
        Dim ldomVariantNode As XmlElement = .AddElement("Variant", ldomValue)
				' A failing variant returns False, leaving the Value and Variant elements already
				' added.
				If Not WriteToVariantNode(ldomVariantNode) Then
					Return False
				End If
			Else
        '...value as a string
        Dim ldomDisplayNode As XmlElement = .AddElement("Display", ldomValue)
				Dim lVarValue As Object = Nothing
				Me.GetValue(lVarValue)
				.AddAttribute("string", .ValueToString(lVarValue), ldomDisplayNode)
			End If
		End With
		Return True
  End Function

	''' <summary>
	''' Compares the value stored in the node with the current value as text. It reads the node the
	''' same way ReadFromDtmVariable does, but never applies the value.
	''' </summary>
	Public Function CompareDtmVariable(ByVal aDOMNode As System.Xml.XmlElement) As Boolean Implements IRTParameter2.CompareDtmVariable
		Dim lstrFileValue As String = String.Empty

		With m_DtmServerContext.XmlHelpers
			Dim lNSM As XmlNamespaceManager = .GetFdtNamespaceManager(aDOMNode.OwnerDocument)
			If (.SelectSingleNode(aDOMNode, "fdt:Value/fdt:Variant", lNSM, False) IsNot Nothing) Then
				Dim lVariantNode As XmlElement = CType(.SelectSingleNode(aDOMNode, "fdt:Value/fdt:Variant", lNSM), XmlElement)
        ' A variant that GetValueFromVariantNode rejects counts as not equal.
        If (Not GetValueFromVariantNode(lVariantNode, lstrFileValue)) Then
          Return False
        End If
			Else
				Dim ldomDisplayNode As XmlNode = .SelectSingleNode(aDOMNode, "fdt:Value/fdt:Display", lNSM)
				lstrFileValue = .ReadAttribute("string", ldomDisplayNode)
			End If
		End With

		'...value
		Dim lstrNodeValue As String
		Dim lVarValue As Object = Nothing
		Me.GetValue(lVarValue)
		With m_DtmServerContext.XmlHelpers
			' Equality is an exact, case-sensitive string comparison against ValueToString of the
			' current value.
			lstrNodeValue = .ValueToString(lVarValue)
		End With
		'...compare file
		Return (lstrFileValue = lstrNodeValue)
  End Function

	''' <summary>
	''' Reads a DTM item's Variant child and requires semantic information. Unlike
	''' ReadFromDtmVariable, cast and arithmetic failures return False instead of throwing.
	''' </summary>
	Public Function ReadFromDtmItem(ByVal aDOMNode As System.Xml.XmlElement, _
																	ByVal bDeviceAccess As Boolean) As Boolean Implements IRTParameter2.ReadFromDtmItem
		Try
			With m_DtmServerContext.XmlHelpers
				If (Me.Semantic Is Nothing) Then Return False
				'...value
				Dim ldomVariant As XmlElement = CType(.SelectSingleNode(aDOMNode, "fdt:Variant"), XmlElement)
				If Not ReadFromVariantNode(ldomVariant) Then
					Return False
				End If
			End With
      ' Only a successful read marks the data state Persistent.
      Me.m_DtmServerContext.DtmDataState.DataPersistState = IRTPersist.RTDataPersistState.Persistent

    Catch loex As InvalidCastException
      Return False
    Catch loex As ArithmeticException
      Return False
    End Try
    Return True
	End Function

	Public Function WriteToDtmItem(ByVal aDOMNode As XmlElement, ByVal bDeviceAccess As Boolean) As Boolean Implements IRTParameter2.WriteToDtmItem
		' Requires semantic information. With device access and a failed error code classed as a
		' communication, command or device error, an ItemError is written instead of the value.
		With m_DtmServerContext.XmlHelpers
			'...semantic information
			If (Me.Semantic Is Nothing) Then Return False

			'...does the parameter contain an error code?
			'...group error
			If (bDeviceAccess AndAlso (MyBase.ErrorCode IsNot Nothing) AndAlso (Not MyBase.ErrorCode.IsSucceeded) AndAlso _
				(Me.IsCommunicationError OrElse _
				Me.IsCommandError OrElse _
				Me.IsDeviceError)) Then

				'...communication error
				Dim ldomCommError As XmlElement = .AddElement("ItemError", aDOMNode, Nothing)
        ' Every such error is reported as ErrorFromDevice and tagged with the device's physical
        ' address.
        Dim ldomCommErrorCode As XmlElement = .AddElement("CommunicationError", ldomCommError)
        .AddAttribute("communicationError", CRTCommPacket.EncodeCommunicationError(CRTCommPacket.RTCommErrorCode.ErrorFromDevice), ldomCommErrorCode)
        .AddAttribute("tag", Me.m_DtmServerContext.RTContext.DataModel.DeviceData(IRTDataModel.RTDeviceDataKey.PhysicalAddress), ldomCommErrorCode)
			Else
				'...value
				Dim lVariantValueNode As XmlElement = .AddElement("Variant", aDOMNode)
				' Otherwise the value is written as a Variant, and a rejected variant makes the
				' method return False.
				If Not Me.WriteToVariantNode(lVariantValueNode) Then
					Return False
				End If
			End If
		End With
		Return True
	End Function

	''' <summary>
	''' Describes the item rather than its value: type, item type, label, access, semantic ids,
	''' kind, unit and either the possible enumerations or the ranges.
	''' </summary>
	Public Function WriteToDtmItemInfo(ByVal aDOMNode As System.Xml.XmlElement) As Boolean Implements IRTParameter2.WriteToDtmItemInfo
		With m_DtmServerContext.XmlHelpers
      '...semantic information
      Dim ldomSemanticInformation As XmlElement
			If (Me.Semantic Is Nothing) Then Return False
			Dim strItemType As String = String.Empty
			If Not Me.Semantic Is Nothing Then
				' itemType becomes "standard" as soon as a domain with a non-empty id is an FDT
				' application domain, "specific" if only other domains have ids, and stays empty
				' if none do. For example, domain A (specific, id set) followed by B (FDT, id set)
				' gives "standard".
				For Each strDomain As String In Me.Semantic.Domains
					If Not Me.Semantic.DomainValue(strDomain) = String.Empty Then
						If CRTDtmParameters.IsFDTApplicationDomain(strDomain) Then
							strItemType = "standard"
							Exit For
						Else
							strItemType = "specific"
						End If
					End If
				Next
			End If
			.AddAttribute("dataType", Me.Semantic.Type, aDOMNode, "x-schema:FDTDataTypesSchema.xml")
			.AddAttribute("itemType", strItemType, aDOMNode)
			.AddAttribute("label", Me.Label, aDOMNode)
      .AddAttribute("readAccess", Me.IsReadable, aDOMNode, "x-schema:FDTDataTypesSchema.xml")
      .AddAttribute("writeAccess", Me.IsWriteable, aDOMNode, "x-schema:FDTDataTypesSchema.xml")
      ' One SemanticInformation element is written for each domain with a non-empty semantic id,
      ' the same rule WriteToDtmVariable uses.
      For Each strDomain As String In Me.Semantic.Domains
        If Not Me.Semantic.DomainValue(strDomain) = String.Empty Then
          ldomSemanticInformation = .AddElement("SemanticInformation", aDOMNode)
          .AddAttribute("applicationDomain", strDomain, ldomSemanticInformation)
          .AddAttribute("semanticId", Me.Semantic.DomainValue(strDomain), ldomSemanticInformation)
        End If
      Next

			Dim ldomItemKind As XmlElement = .AddElement("ItemKind", aDOMNode, aDOMNode.NamespaceURI)
      .AddAttribute("itemKind", Me.Semantic.Kind, ldomItemKind)

      '...unit information
      If (Me.Unit IsNot Nothing) AndAlso (Not Me.Unit.Equals(String.Empty)) Then
        ' The unit uses the same single-entry enumerator shape as WriteToDocVariable, under
        ' UnitDescription.
        Dim ldomUnitDescription As XmlElement = .AddElement("UnitDescription", aDOMNode, aDOMNode.NamespaceURI)
        Dim ldomEnumEntry As XmlElement = .AddElement("EnumeratorEntry", ldomUnitDescription)
        .AddAttribute("index", 1, ldomEnumEntry)
        .AddAttribute("name", Me.Unit, ldomEnumEntry)
        .AddAttribute("descriptor", " ", ldomEnumEntry)
      End If

			' Enumerations and bitfields list their possible entries. All other styles write
			' item-list ranges, which WriteRanges skips in the cases it rejects.
			If Me.Style = ParameterStyle.Enumeration Or _
				Me.Style = ParameterStyle.Bitfield Then
				Dim ldomItemEnumerators As XmlElement = .AddElement("ValueDescription", aDOMNode, aDOMNode.NamespaceURI)
				Dim ldomEnumeratorList As XmlElement = .AddElement("PossibleEnumerations", ldomItemEnumerators, aDOMNode.NamespaceURI)
				WriteEnumeratorEntries(ldomEnumeratorList)
			Else
				WriteRanges(aDOMNode, True)
			End If
			Return True  'generate a info
		End With
	End Function

#End Region

	Public Overrides ReadOnly Property ShortName() As String Implements IRTParameter2.ShortName, IGUIParameter.ShortName
		Get
      Return MyBase.ShortName
		End Get
	End Property

#Region "IGUIParameter"

	Private ReadOnly Property UiLabel(ByVal aNode As IGUINavigationNode) As String Implements IGUIParameter.UiLabel
		Get
			Return MyBase.GetUiLabel(Me(aNode))
		End Get
	End Property

	Private ReadOnly Property IsReadable() As Boolean Implements IGUIParameter.IsReadable
		Get
			Return MyBase.IsReadable
		End Get
	End Property

	Private ReadOnly Property IsWriteable() As Boolean Implements IGUIParameter.IsWriteable
		Get
			Return MyBase.IsWriteable
		End Get
	End Property

	Private ReadOnly Property IsAction() As Boolean Implements IGUIParameter.IsAction
		Get
			Return MyBase.IsAction
		End Get
	End Property

  Private ReadOnly Property IsExecute() As Boolean Implements IGUIParameter.IsExecute
    Get
      Return MyBase.IsExecute
    End Get
  End Property

  Private ReadOnly Property ParameterFullName() As String Implements IGUIParameter.Name
    Get
      Return MyBase.Name
    End Get
  End Property

  Private ReadOnly Property Style() As ParameterStyle Implements IGUIParameter.Style
		Get
      Return MyBase.Style
		End Get
	End Property

	Private ReadOnly Property Unit() As String Implements IGUIParameter.Unit
		Get
			Return MyBase.Unit
		End Get
	End Property

  Private ReadOnly Property DispValue() As String Implements IGUIParameter.Value
    Get
      Return GetClassDisplayValue()
    End Get
  End Property

  Private ReadOnly Property TimeStamp As Date Implements IGUIParameter.TimeStamp
    Get
      Return MyBase.TimeStamp
    End Get
  End Property

	Private ReadOnly Property PersistentValue(ByVal aNode As IGUINavigationNode) As String Implements IGUIParameter.PersistentValue
		Get
      Return aNode.GetParameterPersistentValue(MyBase.Name)
		End Get
	End Property

	Private ReadOnly Property IsNumeric() As Boolean Implements IGUIParameter.IsNumeric
		Get
			Return MyBase.IsNumeric
		End Get
	End Property

	Private ReadOnly Property DefaultValue() As String Implements IGUIParameter.DefaultValue
		Get
			Return MyBase.DefaultValue
		End Get
	End Property

	Private ReadOnly Property RangeMaxValueAbsolute() As String Implements IGUIParameter.RangeMaxValueAbsolute
		Get
			' A total range has no absolute bounds, so Nothing is returned. Otherwise the bound is
			' shown through the class display conversion; the min property below follows the same
			' rule.
			If Me.Range.IsTotal Then Return Nothing
			Return GetClassDisplayValue(Me.Range.AbsoluteMax)
		End Get
	End Property

	Private ReadOnly Property RangeMinValueAbsolute() As String Implements IGUIParameter.RangeMinValueAbsolute
		Get
			If Me.Range.IsTotal Then Return Nothing
			Return GetClassDisplayValue(Me.Range.AbsoluteMin)
		End Get
	End Property

	Private ReadOnly Property RangeCount() As Integer Implements IGUIParameter.RangeCount
		Get
			Return MyBase.RangeCount
		End Get
	End Property

	Private ReadOnly Property GetRangeMinValues() As String() Implements IGUIParameter.RangeMinValues
		Get
			Return MyBase.RangeMinValues
		End Get
	End Property

	Private ReadOnly Property GetRangeMaxValues() As String() Implements IGUIParameter.RangeMaxValues
		Get
			Return MyBase.RangeMaxValues
		End Get
	End Property

	Private Function IsOutOfRange(ByVal aValue As String) As Boolean Implements IGUIParameter.IsOutOfRange
		Return MyBase.IsValueOutOfRange(aValue)
	End Function

	''' <summary>
	''' This overload takes no argument and reports the out-of-range flag from the base state of the
	''' current value.
	''' </summary>
	Private Function IsOutOfRange() As Boolean Implements IGUIParameter.IsOutOfRange
    Return (MyBase.State.IsOutOfRange)
	End Function

  Private ReadOnly Property TextLength() As Integer Implements IGUIParameter.TextLength
    Get
      Return MyBase.TextLength
    End Get
  End Property

	Private ReadOnly Property ValueList() As String() Implements IGUIParameter.ValueList
		Get
			Return MyBase.ValueList
		End Get
	End Property

	Public ReadOnly Property RawDisplayList() As String() Implements IGUIParameter.RawDisplayList
		Get
			Return MyBase.RawDisplayList
		End Get
	End Property

	Private ReadOnly Property IsCommunicationError() As Boolean Implements IGUIParameter.IsCommunicationError
		Get
			' A Nothing error code counts as no error, here and in the two checks that follow.
			If MyBase.ErrorCode Is Nothing Then Return False
			Return MyBase.ErrorCode.IsCommunicationError
		End Get
	End Property

	Private ReadOnly Property IsDeviceError() As Boolean Implements IGUIParameter.IsDeviceError
		Get
			If MyBase.ErrorCode Is Nothing Then Return False
			Return MyBase.ErrorCode.IsDeviceError
		End Get
	End Property

	Private ReadOnly Property IsCommandError() As Boolean Implements IGUIParameter.IsCommandError
		Get
			If MyBase.ErrorCode Is Nothing Then Return False
			Return MyBase.ErrorCode.IsCommandError
		End Get
	End Property

	Private ReadOnly Property State() As ParameterState Implements IGUIParameter.State
		Get
			' Error codes take priority: any command, communication or device error gives Invalid
			' before IsInvalid and IsModified are consulted, so a modified value with a device
			' error still shows Invalid.
			If Me.IsCommandError Then
        Return ParameterState.Invalid
      End If
			If Me.IsCommunicationError Then
        Return ParameterState.Invalid
      End If
			If Me.IsDeviceError Then
        Return ParameterState.Invalid
      End If

			If Me.IsInvalid Then Return ParameterState.Invalid
			If Me.IsModified Then Return ParameterState.Modified
			Return ParameterState.Valid
		End Get
	End Property

	Private ReadOnly Property StateErrorText() As String Implements IGUIParameter.StateErrorText
		Get
			Return MyBase.ErrorText
		End Get
	End Property

	Private ReadOnly Property Source() As ParameterSource Implements IGUIParameter.Source
		Get
      Return MyBase.ParameterSource
		End Get
	End Property

	Private ReadOnly Property Help() As String Implements IGUIParameter.Help
		Get
      Return MyBase.Help
		End Get
	End Property

	Private ReadOnly Property GetToolTip(ByVal aNode As IGUINavigationNode) As String Implements IGUIParameter.ToolTipText
		Get
			' Without a navigation node there is no tooltip, so an empty string is returned.
			If aNode Is Nothing Then
				Return String.Empty
			End If
			Return aNode.ToolTipText(MyBase.Name)
		End Get
	End Property

	Private Function DoPreEdit(ByVal astrClient As String) As Boolean Implements IGUIParameter.DoPreEdit
		Return MyBase.DoPreEdit(astrClient)
	End Function

	Private Function DoPostEdit(ByVal astrClient As String) As Boolean Implements IGUIParameter.DoPostEdit
		Return MyBase.DoPostEdit(astrClient)
	End Function

	Private Function GetExternalControl() As IGUIExternalControl Implements IGUIParameter.GetExternalControl
		' Each call wraps the base's external control dependency in a new CDtmExternalControl.
		Return New CDtmExternalControl(MyBase.GetExternalControlDepend)
	End Function

	Private ReadOnly Property ValueIconIndex() As Integer Implements IGUIParameter.ValueIconIndex
		Get
			Return MyBase.ValueIconIndex
		End Get
	End Property

  Private ReadOnly Property ParameterIconIndex() As Integer Implements IGUIParameter.ParameterIconIndex
    Get
      Return MyBase.IconIndex
    End Get
  End Property

	Private ReadOnly Property IsInvalidModified() As Boolean Implements IGUIParameter.IsInvalidModified
		Get
			Return MyBase.IsInvalidModified
		End Get
	End Property

	Private ReadOnly Property IsUpperCase() As Boolean Implements IGUIParameter.IsUpperCase
		Get
      ' True only if there is at least one range and every min and max bound is string-typed and
      ' lies within A..Z. For example, "A".."F" gives True, while "a".."z" or a numeric bound
      ' gives False.
      Dim lprocRange As CProcessRange = MyBase.Range
			If lprocRange.Count = 0 Then Return False

			For lRangeIndex As Integer = 0 To lprocRange.Count - 1
				Dim lprocMin As CProcessValue = lprocRange.GetMin(lRangeIndex)
				Dim lprocMax As CProcessValue = lprocRange.GetMax(lRangeIndex)
        If lprocMin.DataType <> TypeCode.String OrElse lprocMax.DataType <> TypeCode.String Then Return False

				If Not m_UpperCase.IsBetween(lprocMin) OrElse _
						Not m_UpperCase.IsBetween(lprocMax) Then
          Return False
        End If
      Next
      Return True
    End Get
  End Property

	Private ReadOnly Property ProtectedByEdit() As Boolean Implements IGUIParameter.ProtectedByEdit
		Get
			Return MyBase.ProtectedByEdit
		End Get
	End Property

	Private Sub SetProtectedByEdit(ByVal abValue As Boolean) Implements IGUIParameter.SetProtectedByEdit
		MyBase.ProtectedByEdit = abValue
	End Sub
#End Region

	''' <summary>
	''' Cloning goes through the protected constructor, so the provider also maps the server
	''' context.
	''' </summary>
	Public Overrides Function SelfClone(ByVal aProvider As ICloneProvider) As ICloneSource
		Return New CDtmParameter(Me, aProvider)
	End Function
End Class
