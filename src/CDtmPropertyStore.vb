' Exposes a property table as a marshaled dictionary and lets clients register as listeners for
' messages. The IPropertyStore listener methods pass straight through to a private broker, which
' keeps receivers by id under a lock. On Notify, the broker starts an asynchronous call to each
' receiver except the originator. A receiver whose call fails when it completes is traced and
' removed, so it gets no further messages after its first failed delivery.
Option Strict
Option Explicit

Imports System.Collections.Generic
Imports MIDETRA.DTM.Model.PrivateFunctions
Imports MIDETRA.DTM.Global.Tracing
Imports MIDETRA.DTM.Remoting

<System.Runtime.InteropServices.ComVisible(False)> _
Friend Class CDtmPropertyStore : Implements IPropertyStore

    ''' <summary>
    ''' A Nothing tracer makes the broker constructor throw ArgumentNullException, so a store cannot
    ''' be created without one.
    ''' </summary>
    Public Sub New(ByVal aPropertyTable As Hashtable, ByVal aTracer As CMethodTracer)
        m_Data = New MarshaledHashtable(aPropertyTable)
        m_Broker = New CDtmPropertyBroker(aTracer)
    End Sub


#Region "IPropertyStore implementation"
    Private m_Data As MarshaledHashtable
    Public ReadOnly Property Data() As System.Collections.IDictionary Implements IPropertyStore.Data
        Get
            Return m_Data
        End Get
    End Property

#Region "IPropertyStore listener implementation"

    Private Function AddListener(ByVal aReceiverId As String, ByVal aReceiver As DAsyncReceiver) As Boolean Implements IPropertyStore.AddListener
        Return m_Broker.AddListener(aReceiverId, aReceiver)
    End Function

    Private Sub RemoveListener(ByVal aReceiverId As String) Implements IPropertyStore.RemoveListener
        m_Broker.RemoveListener(aReceiverId)
    End Sub

    Private Sub Notify(ByVal aOriginatorId As String, ByVal aMsg As String) Implements IPropertyStore.Notify
        m_Broker.Notify(aOriginatorId, aMsg)
    End Sub

    Private m_Broker As CDtmPropertyBroker
#End Region 'IPropertyStore listener implementation
#End Region

#Region "IPropertyStore broker implementation"
    Private Class CDtmPropertyBroker

        Public Sub New(ByVal aTracer As CMethodTracer)
            If aTracer Is Nothing Then
                Throw New ArgumentNullException("aTracer")
            End If
            m_Tracer = aTracer
        End Sub

        Private m_Tracer As CMethodTracer
        Private m_SyncRoot As New Object
        Private m_Listeners As Hashtable = Nothing

        ''' <summary>
        ''' Passed as the async state of each BeginInvoke, so the completion callback knows which
        ''' delegate to finish and which id to remove on failure.
        ''' </summary>
        Private Class AsyncCallBackData
            Public ReceiverDelegate As DAsyncReceiver
            Public ReceiverId As String
        End Class

        ''' <summary>
        ''' Runs when a receiver call completes. EndInvoke rethrows any exception from that call,
        ''' and the exception is traced and the receiver unregistered.
        ''' </summary>
        Private Sub SendMessageCallback(ByVal ar As IAsyncResult)
            Dim lCallBackData As AsyncCallBackData = DirectCast(ar.AsyncState, AsyncCallBackData)

            Try
                lCallBackData.ReceiverDelegate.EndInvoke(ar)
            Catch ex As Exception 'delegate error, remove receiver
                m_Tracer.ReportMessage(String.Format("Client call to {0} failed: {1}", lCallBackData.ReceiverId, ex.Message), ITracer.RTSeverity.Error)
                RemoveListener(lCallBackData.ReceiverId)
            End Try

        End Sub

        ''' <summary>
        ''' Registers a receiver under its id and creates the table on first use. A duplicate id is
        ''' refused with False, and the receiver already registered is kept.
        ''' </summary>
        Public Function AddListener(ByVal aReceiverId As String, ByVal aReceiver As DAsyncReceiver) As Boolean
            SyncLock m_SyncRoot
                If m_Listeners Is Nothing Then
                    m_Listeners = New Hashtable
                End If

                If m_Listeners.ContainsKey(aReceiverId) Then
                    m_Tracer.ReportMessage(String.Format("Failed to add listener {0}, listener is already registered.", aReceiverId), ITracer.RTSeverity.Info)
                    Return False
                End If

                m_Listeners.Add(aReceiverId, aReceiver)
                m_Tracer.ReportMessage(String.Format("Listener {0} added.", aReceiverId), ITracer.RTSeverity.Info)
                Return True
            End SyncLock 'm_SyncRoot
        End Function

        ''' <summary>
        ''' Removing an unknown id leaves the table unchanged but is still traced. Once the table is
        ''' empty it goes back to Nothing, the same state Notify tests for.
        ''' </summary>
        Public Sub RemoveListener(ByVal aReceiverId As String)
            SyncLock m_SyncRoot
                If m_Listeners Is Nothing Then Return

                m_Listeners.Remove(aReceiverId)
                m_Tracer.ReportMessage(String.Format("Listener {0} removed.", aReceiverId), ITracer.RTSeverity.Info)
                If m_Listeners.Count = 0 Then
                    m_Listeners = Nothing
                End If
            End SyncLock 'm_SyncRoot
        End Sub

        ''' <summary>
        ''' Sends aMsg to every listener whose id differs from aOriginatorId, so a client does not
        ''' receive its own message. The calls are started with BeginInvoke while the lock is held
        ''' and are not awaited. They share one callback, and each call gets its own state object.
        ''' </summary>
        Public Sub Notify(ByVal aOriginatorId As String, ByVal aMsg As String)
            SyncLock m_SyncRoot
                If m_Listeners Is Nothing Then Return

                Dim lCallback As New AsyncCallback(AddressOf Me.SendMessageCallback)

                For Each entry As DictionaryEntry In m_Listeners
                    Dim receiverId As String = CStr(entry.Key)
                    If receiverId <> aOriginatorId Then
                        Dim lReceiver As DAsyncReceiver = DirectCast(entry.Value, DAsyncReceiver)
                        Dim lCallBackData As New AsyncCallBackData
                        lCallBackData.ReceiverDelegate = lReceiver
                        lCallBackData.ReceiverId = receiverId

                        m_Tracer.ReportMessage(String.Format("Sending message to listener {0}.", receiverId), ITracer.RTSeverity.Info)

                        lReceiver.BeginInvoke(
                            aOriginatorId,
                            receiverId,
                            aMsg,
                            lCallback,
                            lCallBackData)
                    End If
                Next

            End SyncLock
        End Sub

    End Class 'CDtmPropertyBroker
#End Region
End Class
