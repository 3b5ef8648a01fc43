' Takes a fixed snapshot of the channels in a hashtable and walks them in array order through
' First and NextOf, while forwarding property-bag reads and writes to each channel. A cursor
' (index plus current channel) lets NextOf skip a search when it is given the channel it returned
' last. Each channel must also implement IRTPersist, or the cast in the persistence loops throws.
Imports MIDETRA.DTM.FDT.Runtime

<System.Runtime.InteropServices.ComVisible(False)> _
Public Class CDtmChannelList
  Implements IRTChannelList
  Implements IRTPersist


  Private m_Channels() As IRTChannel
  Private m_nPosition As Integer
  Private m_Current As IRTChannel

  Public Sub New(ByVal aChannels As Hashtable)
    ' Copies the values into an array, so order follows the hashtable's enumeration and later
    ' changes to the hashtable are not seen; an empty table gives a zero-length array.
    ReDim m_Channels(aChannels.Count - 1)
    aChannels.Values.CopyTo(m_Channels, 0)

    m_nPosition = -1
    m_Current = Nothing
  End Sub


  ''' <summary>
  ''' Matches by reference and returns -1 when the channel is not in the list.
  ''' </summary>
  Private Function LookupElementIndex(ByVal anElement As IRTChannel) As Integer
    For idx As Integer = m_Channels.Length - 1 To 0 Step -1
      If m_Channels(idx) Is anElement Then
        Return idx
      End If
    Next

    Return -1
  End Function

  Public Function First() As IRTChannel Implements IRTChannelList.First
    'fetch first item
    If m_Channels.Length > 0 Then
      m_nPosition = 0
      m_Current = m_Channels(m_nPosition)
    Else
      m_nPosition = -1
      m_Current = Nothing
    End If

    Return m_Current
  End Function

  Public Function NextOf(ByVal aCurrent As IRTChannel) As IRTChannel Implements IRTChannelList.NextOf
    Dim position As Integer
    If (aCurrent Is m_Current) Then
      position = m_nPosition
    Else
      position = LookupElementIndex(aCurrent)
    End If

    'fetch next item
    If (position >= 0) AndAlso (position < (m_Channels.Length - 1)) Then
      m_nPosition = position + 1
      m_Current = m_Channels(m_nPosition)
      Return m_Current
    Else
      Return Nothing
    End If
  End Function

  ''' <summary>
  ''' Initialize this object upon InitNew
  ''' </summary>
  Public Sub InitNew(ByVal aDtmInit As CRTDtmInit) Implements IRTPersist.InitNew
  End Sub

  ''' <summary>
  ''' Initialize this object from a property bag
  ''' </summary>
  ''' <param name="aPropBag">Source property bag</param>
  Public Sub ReadFromPropBag(ByVal aPropBag As CRTPropertyBag) Implements IRTPersist.ReadFromPropBag
    'persist all channels
    Dim persist As IRTPersist
    For Each channel As IRTChannel In m_Channels
      persist = CType(channel, IRTPersist)
      persist.ReadFromPropBag(aPropBag)
    Next
  End Sub

  ''' <summary>
  ''' Write this object to a property bag
  ''' </summary>
  ''' <param name="aPropBag">Target property bag</param>
  Public Sub WriteToPropBag(ByVal aPropBag As CRTPropertyBag) Implements IRTPersist.WriteToPropBag
    'persist all channels
    Dim persist As IRTPersist
    For Each channel As IRTChannel In m_Channels
      persist = CType(channel, IRTPersist)
      persist.WriteToPropBag(aPropBag)
    Next
  End Sub
End Class
