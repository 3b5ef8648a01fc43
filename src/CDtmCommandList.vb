Imports MIDETRA.DTM.FDT.Runtime.Comm
Imports MIDETRA.DTM.Model.CommunicationModel
Imports MIDETRA.DTM.Model.DataServer
Imports MIDETRA.DTM.Model.DataModel
Imports MIDETRA.DTM.FDT.Runtime

''' <summary>
''' Builds the command objects for one asynchronous order and hands them out in list order. Each
''' entry carries its own busy and delayed-response retry settings.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class CDtmCommandList
	Implements IRTCommandList
	
	'Der Abwickler wird immer den IRTCommand zurückgeben, der
	'als nächstes abzuwickeln ist. Dies wird zur Durchlaufsteuerung benötigt.
	' Zusätzlich wird mitgeliefert, ob der Befehl für die Aufbereitung der
	' Automatik herangezogen wird oder zum Download.
	'
	'Für den DTM-Server fehlt nur zum berechnen des nächsten Befehls, daß die
	' CommList auch noch für die Aufbereitung der Automatik benötigt wird.
	' Desweiteren müssen Kommandos mit Abhängigkeiten zum Prozess bei der
	' Aufbereitung der Automatik als Befehl übernommen werden, welche bei der
	' Aufbereitung der sich daraus ergebenden Kommunikationsauftragsliste als
	' Download-Befehl ausgesteuert werden.

	Private m_Comms As Collection
	Private m_nPosition As Integer
	Private m_Current As IRTCommand
	
	
	Public Sub New(ByVal aCommandList As CAsyncCommandList, ByVal aComModule As CCommunicationModule, ByVal aMirror As CDtmMirror, ByVal aRtContext As CRTContext)
		MyBase.New()
		Dim pIsWrite As Boolean
		Dim pCommand As CCommand
		Dim pCommList As CCommandList
		Dim lDtmCommand As CDtmCommand

		Dim pDataModel As CDtmDataModel
		pDataModel = aRtContext.DataModel
		pIsWrite = aCommandList.Order.IsWrite

		Dim aSDCTable As MIDETRA.DTM.Model.DataModel.CSDCDependTable
		aSDCTable = aMirror.SDCDependTable
		m_Comms = New Collection
		If aSDCTable Is Nothing Then
			Exit Sub
		End If

		Dim lTransIdList As ICS.Libraries.ProcessModel.CProcessTransIdList
		lTransIdList = aCommandList.TransIdList
		pCommList = aCommandList
		' For a mixed list the commands of any class are fetched first, and that list is
		' walked instead.
		If aCommandList.IsMixed Then
			pCommList = aCommandList.GetCommands(CCommand.eClass.eANY)
		End If
		
		Dim lCommandIndex As Integer
		Dim lNotReqList As CCommandList
		Dim lPNotReqList As ICS.Libraries.ProcessModel.CProcessTransIdList
		Dim lElementIndex As Integer
		
		For lCommandIndex = 0 To pCommList.Count - 1
			pCommand = pCommList.[Me](lCommandIndex)
			
			' Reset for every command, so that a command which is already complete is created
			' without the previous command's not-requested list.
			lNotReqList = Nothing
			' With a write order only read-type commands go on, and with a read order only
			' write-type commands go on. Every other command jumps to NextCommand.
			If pIsWrite AndAlso pCommand.IsTypeOf(CCommand.eType.eRead) Then
				'Kein IsWrite und IsRead. Dieses Kommando funktioniert bei DTMs!!!!
			ElseIf pIsWrite OrElse (Not pCommand.IsTypeOf(CCommand.eType.eWrite)) Then 
				GoTo NextCommand
			End If
			If Not pCommand.IsCompletely(lTransIdList) Then
				lPNotReqList = Nothing
				lNotReqList = aComModule.GetNotRequested(pCommand, lTransIdList, lPNotReqList)
				
				' For a read command, each not-requested part becomes its own command, added
				' ahead of the main command. For a write command the missing values are taken
				' from the mirror and set on the command instead.
				If pIsWrite And pCommand.IsTypeOf(CCommand.eType.eRead) Then
					For lElementIndex = 0 To lNotReqList.Count - 1
						lDtmCommand = pDataModel.ProtocolFactory.CreateCommandObject(lNotReqList.[Me](lElementIndex), False, aRtContext, Nothing) 'KEINE VARIABLENLISTE INUTZEN
						FillCommandSettings(lDtmCommand, aSDCTable)
						m_Comms.Add(lDtmCommand)
					Next lElementIndex
				Else
					Dim lVar As ICS.Libraries.ProcessModel.CProcessTagList
					lVar = aMirror.GetParameters(lPNotReqList)
					Dim lTagIndex As Integer
					For lTagIndex = 0 To lVar.Count - 1
						pCommand.SetValue(lVar(lTagIndex).TransId, lVar(lTagIndex).Value)
					Next lTagIndex
				End If
			End If
			' lNotReqList is Nothing here when the command was already complete.
			lDtmCommand = pDataModel.ProtocolFactory.CreateCommandObject(pCommand, pIsWrite, aRtContext, lNotReqList) 'KEINE VARIABLENLISTE INUTZEN
			FillCommandSettings(lDtmCommand, aSDCTable)
			m_Comms.Add(lDtmCommand)
NextCommand: 
		Next lCommandIndex
		' Position 0 with no current command means First has not run yet.
		m_nPosition = 0
		m_Current = Nothing
	End Sub
	
	
	''' <summary>
	''' Returns the 1-based Collection index of the entry that is the same object as aElement,
	''' searching from the end. Returns 0 if there is none.
	''' </summary>
	Private Function LookupElementIndex(ByVal aElement As Object) As Integer
		Dim lIndex As Integer
		
		For lIndex = m_Comms.Count To 1 Step -1
			If m_Comms.Item(lIndex) Is aElement Then
				LookupElementIndex = lIndex
				Exit Function
			End If
		Next lIndex
		LookupElementIndex = 0
	End Function
	
	''' <summary>
	''' Each setting is overwritten only when the table holds its key. A missing key leaves the
	''' command's own value.
	''' </summary>
	Private Sub FillCommandSettings(ByVal aDtmCommand As CDtmCommand, ByVal aSDCTable As MIDETRA.DTM.Model.DataModel.CSDCDependTable)
		Dim pValue As Integer

		If aSDCTable.GetItemValue("DEVICE_BUSY_RETRIES", pValue) Then
			aDtmCommand.BusyRetryCount = pValue
		End If
		If aSDCTable.GetItemValue("DEVICE_BUSY_RETRIES_DELAY", pValue) Then
			aDtmCommand.BusyRetryDelay = pValue
		End If
		If aSDCTable.GetItemValue("DELAY_RESP_RETRIES", pValue) Then
			aDtmCommand.DelayedResponseRetryCount = pValue
		End If
		If aSDCTable.GetItemValue("DELAY_RESP_RETRIES_DELAY", pValue) Then
			aDtmCommand.DelayedResponseRetryDelay = pValue
		End If
	End Sub
	
	
	''' <summary>
	''' On an empty list aCommand becomes Nothing and aDownLoad is left unchanged.
	''' </summary>
	Public Sub First(ByRef aCommand As IRTCommand, ByRef aDownLoad As Boolean) Implements MIDETRA.DTM.FDT.Runtime.Comm.IRTCommandList.First
		m_nPosition = 0
		m_Current = Nothing
		If m_Comms.Count > 0 Then
			Dim lCommand As CDtmCommand
			lCommand = m_Comms.Item(1)
			m_nPosition = 1
			m_Current = lCommand
			aDownLoad = lCommand.DownloadMode
		End If
		aCommand = m_Current
	End Sub
	
	Public Sub NextElement(ByRef aCommand As IRTCommand, ByRef aDownLoad As Boolean) Implements MIDETRA.DTM.FDT.Runtime.Comm.IRTCommandList.NextElement
		Dim n As Integer
		' Fast path when the caller passes back the command it last received. Any other
		' command is found by reference.
		If aCommand Is m_Current Then
			n = m_nPosition
		Else
			n = LookupElementIndex(aCommand)
		End If
		' Nothing is returned after the last entry or for a command that is not in the list.
		' In that case position and aDownLoad stay as they were.
		aCommand = Nothing
		If n > 0 Then
			If n < m_Comms.Count Then
				n = n + 1
				Dim lCommand As CDtmCommand
				lCommand = m_Comms.Item(n)
				m_nPosition = n
				m_Current = lCommand
				aCommand = m_Current
				aDownLoad = lCommand.DownloadMode
			End If
		End If
	End Sub
End Class
