' Adapts a runtime communicator to the GUI communicator interface by turning runtime communication
' and busy states into GUI enumeration values and passing connection open and close calls through.
' A boolean "disturbed" flag lives in a CVariantValue that the copy constructor shares instead of
' recreating, so a communicator and every copy made from it read and write the same flag. The flag
' shapes the connection-state mapping: an FDT communication that is off while disturbed is
' reported as a disconnection with data exchange. Reading CommState or Disturbed while the runtime
' is off clears the flag, so the special state lasts only until the first such read. Transaction
' evaluation first hands each request's status code to its command, then maps the group's final
' result.
Imports System
Imports MIDETRA.DTM.Model.CommunicationModel
Imports MIDETRA.DTM.GUI.Interface.Remoting

#Region " GUI Communicator "

''' <summary>
''' Association between the Runtime-Layer and the GUI-Layer
''' </summary>
''' <remarks></remarks>
<System.Runtime.InteropServices.ComVisible(False)> Public Class CDtmCommunicator : Implements IGUICommunicator

#Region " Communicator "

#Region " Construction "

    ''' <summary>
    ''' Creates a new flag object for this communicator, and copies made from it through the other
    ''' constructor reuse that same object.
    ''' </summary>
    Public Sub New(ByVal aCommunicator As FDT.Runtime.CRTCommunicator)
        m_Communicator = aCommunicator
        m_SharedDisturbed = New ICS.Libraries.Core.CVariantValue(System.TypeCode.Boolean)
    End Sub

    ''' <summary>
    ''' Takes the same runtime communicator and the same flag object, not a new one, so SetDisturbed
    ''' on the original or on any copy is seen by all of them.
    ''' </summary>
    Public Sub New(ByVal aOriginalCommunicator As CDtmCommunicator)
        m_Communicator = aOriginalCommunicator.m_Communicator
        m_SharedDisturbed = aOriginalCommunicator.m_SharedDisturbed
    End Sub

#End Region

#Region " Private member forward "

    Private m_Communicator As FDT.Runtime.CRTCommunicator
    Private m_SharedDisturbed As ICS.Libraries.Core.CVariantValue = Nothing
    ''' <summary>
    ''' Wraps GetValue and SetValue on the shared variant so the rest of the class works with a
    ''' plain Boolean.
    ''' </summary>
    Private Property SharedDisturbed() As Boolean
        Get
            Dim bValue As Boolean
            m_SharedDisturbed.GetValue(bValue)
            Return bValue
        End Get
        Set(ByVal Value As Boolean)
            m_SharedDisturbed.SetValue(Value)
        End Set
    End Property

#End Region

#End Region

#Region " Private Functions "

    ''' <summary>
    ''' Example: CommOff with the flag set and an FDT communication present gives
    ''' OnlineDisconnectedWithDataExchange, while the same flag without FDT communication gives
    ''' plain OnlineDisconnected. Tx and Rx waiting both map to data exchange, and denied and error
    ''' both map to a failed connection. A state not listed reaches End Select with no Return, so
    ''' the function returns the enumeration's zero value.
    ''' </summary>
    Private Function FDTConnectionToGUIConnection( _
                    ByVal aCommState As FDT.Runtime.CRTCommunicator.RTCommunicatorCommState) _
                As GUI.Interface.Remoting.ConnectionStates

        Select Case aCommState
            Case FDT.Runtime.CRTCommunicator.RTCommunicatorCommState.CommOff
                If (SharedDisturbed AndAlso IsFdtCommunication) Then
                    Return Global.MIDETRA.DTM.GUI.Interface.Remoting.ConnectionStates.OnlineDisconnectedWithDataExchange
                Else
                    Return Global.MIDETRA.DTM.GUI.Interface.Remoting.ConnectionStates.OnlineDisconnected
                End If
            Case FDT.Runtime.CRTCommunicator.RTCommunicatorCommState.CommOn
                Return Global.MIDETRA.DTM.GUI.Interface.Remoting.ConnectionStates.OnlineConnected

            Case FDT.Runtime.CRTCommunicator.RTCommunicatorCommState.CommTxWaiting
                Return Global.MIDETRA.DTM.GUI.Interface.Remoting.ConnectionStates.OnlineDataExchange

            Case FDT.Runtime.CRTCommunicator.RTCommunicatorCommState.CommRxWaiting
                Return Global.MIDETRA.DTM.GUI.Interface.Remoting.ConnectionStates.OnlineDataExchange

            Case FDT.Runtime.CRTCommunicator.RTCommunicatorCommState.CommDenied
                Return Global.MIDETRA.DTM.GUI.Interface.Remoting.ConnectionStates.OnlineConnectionFailed

            Case FDT.Runtime.CRTCommunicator.RTCommunicatorCommState.CommError
                Return Global.MIDETRA.DTM.GUI.Interface.Remoting.ConnectionStates.OnlineConnectionFailed

        End Select

    End Function

    ''' <summary>
    ''' Shared because it reads no instance state: True maps to CommunicationInProgress and False to
    ''' NoCommunicationInProgress.
    ''' </summary>
    Private Shared Function FDTCommInProgressToGUICommInProgress( _
                        ByVal aCommunicationIsActive As Boolean) _
        As CommunicationInProgressStates

        If aCommunicationIsActive Then
            Return CommunicationInProgressStates.CommunicationInProgress
        Else
            Return CommunicationInProgressStates.NoCommunicationInProgress
        End If
    End Function

#End Region

#Region " Public Properties "

    Public ReadOnly Property CommState() _
        As GUI.Interface.Remoting.ConnectionStates _
        Implements GUI.Interface.Remoting.IGUICommunicator.CommState

        Get
            Dim lState As GUI.Interface.Remoting.ConnectionStates = FDTConnectionToGUIConnection(m_Communicator.CommState)
            'When we are offline, we need to repair the shared variable now.
            If SharedDisturbed Then
                ' The flag is cleared after the mapping above, so this read still reports the
                ' disturbed disconnection.
                If m_Communicator.CommState = FDT.Runtime.CRTCommunicator.RTCommunicatorCommState.CommOff Then
                    SharedDisturbed = False
                End If
            End If
            Return lState
        End Get
    End Property

    Public ReadOnly Property CommunicationInProgressState _
        () As CommunicationInProgressStates _
        Implements GUI.Interface.Remoting.IGUICommunicator.CommunicationInProgressState

        Get
            ' The runtime's busy flag alone decides the in-progress state; the connection state is
            ' not consulted.
            Return FDTCommInProgressToGUICommInProgress(m_Communicator.CommunicationIsBusy)
        End Get
    End Property

    Public ReadOnly Property IsFdtCommunication() As Boolean _
        Implements GUI.Interface.Remoting.IGUICommunicator.IsFdtCommunication

        Get
            ' FDT communication counts as present whenever the runtime communicator holds a
            ' non-null FdtCommunication object.
            Return (Not m_Communicator.FdtCommunication Is Nothing)
        End Get
    End Property

    Public ReadOnly Property Disturbed() As Boolean _
        Implements GUI.Interface.Remoting.IGUICommunicator.Disturbed

        Get
            ' Unlike CommState, this clears the flag before reading it, so while the runtime is
            ' off it returns False. After this call, a later CommState read no longer reports
            ' OnlineDisconnectedWithDataExchange.
            If SharedDisturbed Then
                If m_Communicator.CommState = FDT.Runtime.CRTCommunicator.RTCommunicatorCommState.CommOff Then
                    SharedDisturbed = False
                End If
            End If
            Return SharedDisturbed
        End Get
    End Property

    Public Sub SetDisturbed(ByVal abValue As Boolean) _
        Implements GUI.Interface.Remoting.IGUICommunicator.SetDisturbed

        ' Writes through the shared variant, so the new value reaches every communicator that
        ' shares this flag.
        SharedDisturbed = abValue
    End Sub

    Public Function OpenConnection() As Boolean _
        Implements GUI.Interface.Remoting.IGUICommunicator.OpenConnection

        Return m_Communicator.OpenConnection()
    End Function

    Public Sub CloseConnection() _
        Implements GUI.Interface.Remoting.IGUICommunicator.CloseConnection

        ' Closing releases the runtime connection; the disturbed flag is left as it is and is
        ' cleared only by a later state read while the runtime is off.
        m_Communicator.ReleaseConnection()
    End Sub

    Public Function EvaluateTransactionResults( _
        ByVal aTransGroup As FDT.Runtime.CRTTransactionGroup) _
        As CCommandList.eTransResult _
        Implements GUI.Interface.Remoting.IGUICommunicator.EvaluateTransactionResults

        ' Update the error, status and tool tip feedback for the user about what is causing the error.
        For Each Transaction As FDT.Runtime.CRTTransaction In _
                    m_Communicator.GetDataExchangeRequests(aTransGroup.GroupId)
            ' Each request's command is expected to be a CDtmCommand, and the implicit conversion
            ' throws if it is not.
            Dim Command As CDtmCommand = Transaction.Command
            Command.EvaluateTransactionStatusCode(Transaction.StatusCode)
        Next

        ' Set the correct status for the command
        Dim nReturnValue As CCommandList.eTransResult = CCommandList.eTransResult.TrNone
        ' Example: ComRetriesExceeded gives TrCommunicationError. Any group status not listed here
        ' leaves the result at TrNone.
        Select Case aTransGroup.LastResultStatus
            Case FDT.Runtime.CRTTransactionGroup.RTTransactionGroupStatus.ComSucceed : nReturnValue = CCommandList.eTransResult.TrCorrect
            Case FDT.Runtime.CRTTransactionGroup.RTTransactionGroupStatus.ComRetriesExceeded : nReturnValue = CCommandList.eTransResult.TrCommunicationError
            Case FDT.Runtime.CRTTransactionGroup.RTTransactionGroupStatus.ComRejected : nReturnValue = CCommandList.eTransResult.TrDeviceError
        End Select
        Return nReturnValue

    End Function

#End Region

End Class

#End Region
