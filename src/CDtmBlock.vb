' Extends the process-model block with DTM parameter handling: tags created for the block are
' CDtmParameter objects bound to the server context and global data. The bulk methods walk the tag
' list in order, hand each CDtmParameter to its own read, write or audit routine, and return how
' many of those calls returned True; tags of other types are skipped. Cloning goes through the
' clone provider for both the base state and the server context.
Imports MIDETRA.DTM.Model.PrivateFunctions
Imports ICS.Libraries.Core
Imports ICS.Libraries.ProcessModel
Imports System.Windows.Forms
Imports MIDETRA.DTM.FDT.Runtime
Imports MIDETRA.DTM.Model.DataModel

<System.Runtime.InteropServices.ComVisible(False)> _
Public Class CDtmBlock
	Inherits CBlock
       Private m_DtmServerContext As CDtmServerContext = Nothing

       Public Sub New(ByVal aDtmServerContext As CDtmServerContext, ByVal aGlobalData As IMirrorGlobalData)
		MyBase.New(aGlobalData)
		m_DtmServerContext = aDtmServerContext
	End Sub

	Protected Sub New(ByVal aBlock As CDtmBlock, ByVal aProvider As ICloneProvider)
		MyBase.New(aBlock, aProvider)
		' Takes the server context from the provider's SelfCloneOf instead of copying the source's
		' reference directly.
		m_DtmServerContext = aProvider.SelfCloneOf(aBlock.m_DtmServerContext)
	End Sub
	
	Protected Overrides Function CreateTag(ByVal astrName As String, ByVal aType As System.TypeCode) As CProcessTag
		CreateTag = New CDtmParameter(astrName, aType, m_DtmServerContext, m_GlobalData)
	End Function
	
	''' <summary>
	''' The result is left unset for other block types, so the function returns Nothing instead of
	''' throwing.
	''' </summary>
	Public Shared Function [TryCast](ByVal aBlock As CProcessBlock) As CDtmBlock
		If TypeOf aBlock Is CDtmBlock Then
			[TryCast] = aBlock
		End If
	End Function
	
	''' <summary>
	''' Blocks named _MAINPARAMETER are always filtered; otherwise only the exact paths "_PARAMETER"
	''' and "FDT" are unfiltered. Example: "FDT" gives False, while "fdt" gives True because the
	''' match is case-sensitive.
	''' </summary>
	Public Shared Function IsFilteredBlock(ByVal astrParameterPath As String, ByVal aBlock As CProcessBlock) As Boolean
		Static s_unfilteredPaths() As String = {"_PARAMETER", "FDT"}
		
		If aBlock.Name = "_MAINPARAMETER" Then
			IsFilteredBlock = True
		ElseIf Array.IndexOf(s_unfilteredPaths, astrParameterPath) >= 0 Then 
			IsFilteredBlock = False
		Else
			IsFilteredBlock = True
		End If
		
	End Function
	
	Public Function ReadFromPropBag(ByVal aPropBag As MIDETRA.DTM.FDT.Runtime.CRTPropertyBag) As Integer
		Dim lCount As Integer
		Dim pTag As CProcessTag
		Dim pParam As CDtmParameter
		
		For lCount = 0 To Tags.Count - 1
			pTag = Tags(lCount)
			If TypeOf pTag Is CDtmParameter Then
				pParam = pTag
				' Each parameter receives the block's Key as text along with the bag, and only a
				' True result is counted.
				If pParam.ReadFromPropBag(Key.ToString, aPropBag) Then
					ReadFromPropBag += 1
				End If
			End If
		Next lCount
	End Function
	
	Public Function WriteToPropBag(ByVal aHistory As IProcessHistory, ByVal aPropBag As MIDETRA.DTM.FDT.Runtime.CRTPropertyBag) As Integer
		Dim lCount As Integer
		Dim pTag As CProcessTag
		Dim pParam As CDtmParameter
		
		For lCount = 0 To Tags.Count - 1
			pTag = Tags(lCount)
			If TypeOf pTag Is CDtmParameter Then
				pParam = pTag
				If pParam.WriteToPropBag(Key.ToString, aHistory, aPropBag) Then
					WriteToPropBag += 1
				End If
			End If
		Next lCount
	End Function
	
	Function Audit(ByVal aOriginator As IHistoryLinkOriginator, ByVal aHistory As IProcessHistory, ByVal aAudit As ArrayList) As Integer
		Dim lCount As Integer
		Dim pTag As CProcessTag
		Dim pParam As CDtmParameter
		
		For lCount = 0 To Tags.Count - 1
			pTag = Tags(lCount)
			If TypeOf pTag Is CDtmParameter Then
				pParam = pTag
				If pParam.Audit(aOriginator, aHistory, aAudit) Then
					Audit += 1
				End If
			End If
		Next lCount
	End Function
	
	''' <summary>
	''' Appends to the caller's list without clearing it and returns the number added by this block
	''' alone.
	''' </summary>
	Function GetParameters(ByVal aParamList As ArrayList) As Integer
		Dim lCount As Integer
		Dim pTag As CProcessTag
		Dim pParam As CDtmParameter
		
		For lCount = 0 To Tags.Count - 1
			pTag = Tags(lCount)
			If TypeOf pTag Is CDtmParameter Then
				pParam = pTag
				aParamList.Add(pParam)
				GetParameters = GetParameters + 1
			End If
		Next lCount
	End Function
	
	Public Overrides Function SelfClone(ByVal aProvider As ICloneProvider) As ICloneSource
		SelfClone = New CDtmBlock(Me, aProvider)
	End Function
End Class
