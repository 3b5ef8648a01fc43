Imports System.Collections.Generic
Imports System.Runtime.InteropServices
Imports MIDETRA.DTM.GUI.Interface.Remoting

Namespace Remoting
    '*************************************************************************************************
    '* Class representing an IGUIObserver.
    '* The GUI observer entity inherits from a MarshalByRefObject implementing the IFDTGuiObserver
    '* interface.
    '*************************************************************************************************
    <ComVisible(False)> _
    Public Class CDtmGUIObserver
		'*****************************************************************
		'* Members variable including state and status
		'*****************************************************************
		Private m_GuiObserver As Hashtable = New Hashtable()
		''' <summary>
		''' This counts overlapping communications, and the code below never lets it go below zero.
		''' </summary>
		Private m_CommunicationInProgressStateCounter As Integer = 0
		''' <summary>
		''' A separate lock object guards the counter, because SyncLock needs a reference type and
		''' cannot lock the Integer itself.
		''' </summary>
		Private m_CounterLock As New Object()

		'************************************************************************
		'* Method used to set the CommunicationInProgressCounter
		'* The call (true) back in method returned increases/decreases the
		'* counter. At the end the result is checked to determine if there is
		'* communication in progress. It is of course possible that there is no
		'* communication in progress any more when the result is checked.
		'*
		'* This procedure is thread safe to avoid difficulties
		'* solved in MIDETRA.DTM.Device.Business.Remoting.CDtmGUIObserver CR #55227
		'************************************************************************
		Public Function SetCommunicationInProgressCounter(ByVal aCommunicationInProgressState As CommunicationInProgressStates) As Boolean
			Dim ReturnValue As Boolean = False

			SyncLock m_CounterLock
				'Increment or reset to zero counter <SetCommunicationInProgress>
				If aCommunicationInProgressState = CommunicationInProgressStates.eInProgress Then
					' Two eInProgress calls followed by one other state leave the counter at 1, so
					' the result is still True.
					m_CommunicationInProgressStateCounter = m_CommunicationInProgressStateCounter + 1
				Else
					' Every state other than eInProgress decrements, clamped at zero, so surplus
					' end notifications change nothing.
					If m_CommunicationInProgressStateCounter > 0 Then
						m_CommunicationInProgressStateCounter = m_CommunicationInProgressStateCounter - 1
					End If
				End If

				' The result is taken inside the lock but may already be stale when the caller
				' reads it.
				ReturnValue = (m_CommunicationInProgressStateCounter > 0)
			End SyncLock

			Return ReturnValue
		End Function

        '*****************************************************************
        '* Registers a gui for this project.
        '*****************************************************************
        Public Function Register(ByVal aGuiObserver As GUI.Interface.Remoting.IGUIObserver) As Boolean
            SyncLock m_GuiObserver
                ' A duplicate InvokeId is rejected and the first registration stays. A Nothing
                ' observer or InvokeId throws instead of returning False.
                If m_GuiObserver.ContainsKey(aGuiObserver.InvokeId) Then
                    Return False
                End If

                'Add gui observer to list. List orders observers by its invokeId.
                m_GuiObserver.Add(aGuiObserver.InvokeId, aGuiObserver)
            End SyncLock

            Return True
        End Function

        '*****************************************************************
        '* Deregisters a gui for this project.
        '*****************************************************************
        Public Function Deregister(ByVal aGuiObserver As GUI.Interface.Remoting.IGUIObserver) As Boolean
            SyncLock m_GuiObserver
                If Not m_GuiObserver.ContainsKey(aGuiObserver.InvokeId) Then
                    Return False
                End If

                'Remove gui observer from list. List orders observers by its invokeId.
                m_GuiObserver.Remove(aGuiObserver.InvokeId)
            End SyncLock

            Return True
        End Function

        '*****************************************************************
        '* Get the current number of registered GUI's.
        '*****************************************************************
        Public ReadOnly Property RegisteredGuiCount() As Integer
            Get
                Return m_GuiObserver.Count
            End Get
        End Property

        '*****************************************************************
        '* Get a list of all registered GUI's.
        '*****************************************************************
        Public ReadOnly Property RegisteredGuis() As GUI.Interface.Remoting.IGUIObserver()
            Get
                Dim Result As GUI.Interface.Remoting.IGUIObserver()

                SyncLock m_GuiObserver
                    ' With no registered GUI this is ReDim Result(-1), which gives an empty array,
                    ' so callers can loop without a check.
                    ReDim Result(m_GuiObserver.Count - 1)
                    ' The snapshot lets callers iterate outside the lock. Hashtable enumeration
                    ' order is unspecified, so GUIs are visited in no defined order.
                    m_GuiObserver.Values.CopyTo(Result, 0)
                End SyncLock

                Return Result
            End Get
        End Property

		Private Sub DoGUIEvent(ByVal aEvent As GUI.Interface.Remoting.IGUIObserver.GuiManEventType, Optional ByVal aEventParameter As Object = Nothing)
			Select Case aEvent
				Case GUI.Interface.Remoting.IGUIObserver.GuiManEventType.gmeCommunicationInProgress
					If aEventParameter Is Nothing Then
						' A communication in progress event without a parameter clears the counter
						' outright, however many starts were counted.
						SyncLock m_CounterLock
							m_CommunicationInProgressStateCounter = 0
						End SyncLock
					End If
			End Select
		End Sub

		'*****************************************************************
		'* The a GUI event is passed to all registered GUI.
		'*****************************************************************
		Public Function GUIEvent(ByVal aEvent As GUI.Interface.Remoting.IGUIObserver.GuiManEventType, Optional ByVal aEventParameter As Object = Nothing) As Boolean
			' The counter reset runs before any GUI is notified.
			DoGUIEvent(aEvent, aEventParameter)

			Dim CalledGuis As GUI.Interface.Remoting.IGUIObserver() = RegisteredGuis
			Dim LastGui As GUI.Interface.Remoting.IGUIObserver = Nothing
			Dim SuccessfulGuiCalls As Integer = 0

			For Each Gui As GUI.Interface.Remoting.IGUIObserver In CalledGuis
				LastGui = Gui
				' Every GUI in the snapshot is called, even after one returns False. An exception
				' from a GUI stops the loop and propagates to the caller.
				If (Gui.GUIEvent(aEvent, aEventParameter)) Then SuccessfulGuiCalls = SuccessfulGuiCalls + 1
			Next

			'Back up to a default page
			If Not LastGui Is Nothing AndAlso aEvent = GUI.Interface.Remoting.IGUIObserver.GuiManEventType.gmeBackDefault Then
				LastGui.GUIEvent(GUI.Interface.Remoting.IGUIObserver.GuiManEventType.gmeBack, aEventParameter)
			End If

			' With no GUIs, 0 = 0, so the result is True.
			Return (SuccessfulGuiCalls = CalledGuis.Length)
		End Function

		'*****************************************************************
		'* Get a GUI by its projecth invoke id.
		'*****************************************************************
		Public Function GetGui(ByVal aInvokeId As String) As GUI.Interface.Remoting.IGUIObserver
			Dim ReturnValue As GUI.Interface.Remoting.IGUIObserver = Nothing

			SyncLock m_GuiObserver
				' An unknown id yields Nothing, while a Nothing id makes the Hashtable throw
				' ArgumentNullException.
				ReturnValue = CType(m_GuiObserver(aInvokeId), GUI.Interface.Remoting.IGUIObserver)
			End SyncLock

			Return ReturnValue
		End Function

        '*****************************************************************
        '* Get all Gui's by its function id.
        '*****************************************************************
        Public Function GetGuis(ByVal aFunctionId As String) As GUI.Interface.Remoting.IGUIObserver()
            Dim ReturnValue As New List(Of GUI.Interface.Remoting.IGUIObserver)

            ' This works on a snapshot, so registrations made during the loop are not seen. When
            ' nothing matches, an empty array is returned.
            For Each Gui As GUI.Interface.Remoting.IGUIObserver In RegisteredGuis
                If Gui.FunctionId = aFunctionId Then
                    ReturnValue.Add(Gui)
                End If
            Next Gui

            Return ReturnValue.ToArray()
        End Function
    End Class
End Namespace
