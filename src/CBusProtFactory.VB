Imports MIDETRA.DTM.FDT.Runtime
Imports MIDETRA.DTM.FDT.Runtime.Comm
Imports MIDETRA.DTM.Model.CommunicationModel


''' <summary>
''' Abstract factory class which hides the specifics of a protocol's implementation, allowing adaption of DTMs implemented 
''' with the DeviceDTM.Business to new communication busses without change of the existing code. In addition to the Business
''' objects, especially the bus type specific DLL invocation could be encapsulated by this very implementation class.<br/>
''' This particular class (and the sub assembly it will be packaged in) could be used as a template for the implementation of 
''' any specific bus category.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public MustInherit Class CDtmProtocolFactory
	''' <summary>
	''' Protected member variable allowing implementation and access without property infrastructure
	''' </summary>
	Protected m_ActiveBusCategory As String = String.Empty
	''' <summary>
	''' Getter function for delivery of the database creator constant inclusive name TROVIS as string and vendor application GUID
	''' </summary>
	Public MustOverride Function GetDatabaseCreators() As Model.DataServer.CTrovisModelBase.TCreators
	''' <summary>
	''' Factory method creating the data model object fitting to the bus category in use.
	''' </summary>
	Public MustOverride Function CreateDataModelObject(ByVal aRTContext As FDT.Runtime.CRTContext) As CDtmDataModel
	''' <summary>
	''' Factory method creating the protcol specific CRTCommProtocol implementation.
	''' </summary>
	Public MustOverride Function CreateCommProtocolObject(ByVal aProtocolRevision As String) As CRTCommProtocol
	''' <summary>
	''' Factory method creating the protocol/object specific implementation of the 
	''' activated communication command.
	''' </summary>
	Public MustOverride Function CreateCommandObject(ByVal aCommand As Model.CommunicationModel.CCommand, _
		ByVal bDownload As Boolean, ByVal aRTContext As FDT.Runtime.CRTContext, ByVal aSuspendedCommandList As Model.CommunicationModel.CCommandList) As CDtmCommand
	''' <summary>
	''' Specifies the desired protocol category by bus category GUID as string (inclusive braces)
	''' </summary>
	Public Overridable Property ActiveBusCategory() As String
		Get
			Return m_ActiveBusCategory
		End Get
		Set(ByVal Value As String)
			m_ActiveBusCategory = Value
		End Set
	End Property
End Class

''' <summary>
''' This specific class implements poor man's fall back strategy of loading the most simple and default 
''' language mapping or data model compared to tests loading actual instances of the PROFIBUS DPV0/DPV1, 
''' HART, FF H1, FF HSE etc, using latebinding and hence avoiding run time errors for adventurous single
''' device installations not supporting all these bus categories.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class CDtmDefaultProtocolFactory
	Inherits CDtmProtocolFactory
	Private m_SpecificProtocolFactory As CDtmProtocolFactory = Nothing
	''' <summary>
	''' Factory method creating the correct factory specific to the bus category in use.
	''' </summary>
	Public Shared Function CreateMatchingProtocolFactory(ByVal aBusCat As String) As CDtmProtocolFactory
		Dim aAssemblyName As String = ""
		Dim aClassName As String = ""

		If CRTContext.GuidStringsMatch(aBusCat, "036D1691-387B-11D4-86E1-00E0987270B9") OrElse CRTContext.GuidStringsMatch(aBusCat, "036D1692-387B-11D4-86E1-00E0987270B9") Then
			'The Foundation Fieldbus H1 protocol is automatically afflicted by the HSE module adding, too.
			aAssemblyName = "MidetraDtmFdtComm_FF"
			aClassName = "MIDETRA.DTM.DeviceDTM.Business.CFFProtocolFactory"
		ElseIf CRTContext.GuidStringsMatch(aBusCat, "036D1497-387B-11D4-86E1-00E0987270B9") _
			OrElse CRTContext.GuidStringsMatch(aBusCat, "036D1499-387B-11D4-86E1-00E0987270B9") Then
			'Profibus DPV0 or DPV1
			aAssemblyName = "MidetraDtmFdtComm_PB"
			aClassName = "MIDETRA.DTM.DeviceDTM.Business.CProfibusProtocolFactory"
		ElseIf CRTContext.GuidStringsMatch(aBusCat, "036D1498-387B-11D4-86E1-00E0987270B9") Then
			'Hart
			aAssemblyName = "MidetraDtmFdtComm_HART"
			aClassName = "MIDETRA.DTM.DeviceDTM.Business.CHartProtocolFactory"
		End If

		Dim aBusProtocol As CDtmProtocolFactory = Nothing

		If Not aAssemblyName = "" AndAlso Not aClassName = "" Then
			Dim szPublicKey As String = "null"
			Dim aData As Byte() = System.Reflection.Assembly.GetExecutingAssembly().GetName().GetPublicKeyToken()
			If Not aData Is Nothing _
				AndAlso aData.Length > 0 Then
				szPublicKey = CRTConvStr.ByteArrayToHexStr(aData)
			End If
			aAssemblyName = String.Format("{0}, Version={1}, Culture=neutral, PublicKeyToken={2}", aAssemblyName, _
				"1.2.0.4195", szPublicKey)
			Try
				Dim aAssembly As System.Reflection.Assembly = System.Reflection.Assembly.Load(aAssemblyName)
				If Not aAssembly Is Nothing Then
					aBusProtocol = CType(aAssembly.CreateInstance(aClassName, True), CDtmProtocolFactory)
				End If
			Catch ex As Exception
				Trace.WriteLine(ex.Message)
			End Try
		Else
			Trace.WriteLine("Unknown protocol, couldn't create class factory for bus category " & aBusCat)
		End If
		Return aBusProtocol
	End Function
	''' <summary>
	''' Translates protocol names traditionally specified in DTMs and themed protocol dependent mappings like
	''' language maps or databases to the protocol category GUIDs as defined and recommended by the FDT Guidelines 5.
	''' </summary>
	Public Shared Function ConvertProtocolNameToBusCategoryId(ByVal aName As String) As String
		aName = aName.ToUpper(System.Globalization.CultureInfo.InvariantCulture)
		aName = aName.Replace(" ", "")
		aName = aName.Replace("_", "")
		aName = aName.Replace("-", "")
		Select Case aName
			Case "HART" : Return "036D1498-387B-11D4-86E1-00E0987270B9"
			Case "PROFIBUSDPV0" : Return "036D1497-387B-11D4-86E1-00E0987270B9"
			Case "PROFIBUS", "PROFIBUSDPV1" : Return "036D1499-387B-11D4-86E1-00E0987270B9"
			Case "FF", "FFH1" : Return "036D1691-387B-11D4-86E1-00E0987270B9"
			Case "FFHSE" : Return "036D1692-387B-11D4-86E1-00E0987270B9"
			Case Else : Return String.Empty
		End Select
	End Function

	''' <summary>
	''' Takes care that the member variable for the active bus category is compared to the type of protocol factory 
	''' chosen due to the recent activation, exchanging the attachment as required.
	''' </summary>
	Public Overrides Property ActiveBusCategory() As String
		Get
			Return m_ActiveBusCategory
		End Get
		Set(ByVal Value As String)
			If m_SpecificProtocolFactory Is Nothing _
				OrElse Not CRTContext.GuidStringsMatch(Value, m_SpecificProtocolFactory.ActiveBusCategory) Then
				' Create a matching protocol factory for the newly requested bus category Value
				Dim aProtocolFactory As CDtmProtocolFactory = CreateMatchingProtocolFactory(Value)
				If aProtocolFactory Is Nothing Then
					Throw New System.InvalidOperationException( _
						String.Format("Unsupported bus category '{0}' rejected.", Value))
				Else
					aProtocolFactory.ActiveBusCategory = Value
					m_SpecificProtocolFactory = aProtocolFactory
				End If
			End If
			m_ActiveBusCategory = Value
		End Set
	End Property
	''' <summary>
	''' Delegates the call to the attached, protocol specific instance or else (due to valid fall back strategy)
	''' returns nothing.
	''' </summary>
	Public Overrides Function GetDatabaseCreators() As Model.DataServer.CTrovisModelBase.TCreators
		If m_SpecificProtocolFactory Is Nothing Then
			Return Nothing
		Else
			Return m_SpecificProtocolFactory.GetDatabaseCreators()
		End If
	End Function
	''' <summary>
	''' Delegates the call to the attached, protocol specific instance or else (due to valid fall back strategy)
	''' returns nothing.
	''' </summary>
	Public Overrides Function CreateDataModelObject(ByVal aRTContext As FDT.Runtime.CRTContext) As CDtmDataModel
		If m_SpecificProtocolFactory Is Nothing Then
			Return Nothing
		Else
			Return m_SpecificProtocolFactory.CreateDataModelObject(aRTContext)
		End If
	End Function
	''' <summary>
	''' Delegates the call to the attached, protocol specific instance or else (due to valid fall back strategy)
	''' returns nothing.
	''' </summary>
	Public Overrides Function CreateCommProtocolObject(ByVal aProtocolRevision As String) As CRTCommProtocol
		If m_SpecificProtocolFactory Is Nothing Then
			Return Nothing
		Else
			Return m_SpecificProtocolFactory.CreateCommProtocolObject(aProtocolRevision)
		End If
	End Function
	''' <summary>
	''' Delegates the call to the attached, protocol specific instance or else (due to valid fall back strategy)
	''' returns nothing.
	''' </summary>
	Public Overrides Function CreateCommandObject(ByVal aCommand As Model.CommunicationModel.CCommand, _
		ByVal bDownload As Boolean, ByVal aRTContext As FDT.Runtime.CRTContext, ByVal aSuspendedCommandList As Model.CommunicationModel.CCommandList) As CDtmCommand
		If m_SpecificProtocolFactory Is Nothing Then
			Return Nothing
		Else
			Return m_SpecificProtocolFactory.CreateCommandObject(aCommand, bDownload, aRTContext, aSuspendedCommandList)
		End If
	End Function
End Class
