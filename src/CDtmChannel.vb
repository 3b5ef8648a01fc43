Imports System.Xml
Imports MIDETRA.DTM.FDT.Runtime


''' <summary>
''' A base class that implements fdt100 methods for the getting/setting of the channel parameters 
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class CDtmChannel
  Implements IRTChannel
  Implements IRTPersist

  ''' <summary>
  ''' Keys are "_Channel." + channel Id + ACTIVE_KEY, e.g. "_Channel.Ch1" for channel "Ch1". Saved
  ''' projects depend on this prefix.
  ''' </summary>
  Protected Const ChannelPropbagPrefix As String = "_Channel."

#Region "Private fields"
  Private m_bActive As Boolean
  Private m_ChannelParameter As CRTChannelParameter
#End Region

  Private m_RtContext As CRTContext

  ''' <summary>
  ''' Constructor
  ''' </summary>
  ''' <param name="aRtContext">Run-time context</param>
  ''' <param name="aChannelParameter">Channel parameter object</param>
  Public Sub New(ByVal aRtContext As CRTContext, _
                  ByVal aChannelParameter As CRTChannelParameter)
    Me.m_RtContext = aRtContext
    ' A new channel is inactive until ReadFromPropBag or a caller sets Active.
    m_bActive = False
    m_ChannelParameter = aChannelParameter
  End Sub

#Region "Misc. public properties implementing IRTChannel interface"
  ''' <summary>
  ''' Specify if this channel is active or not
  ''' </summary>
  ''' <value>Value this channel is configured as "active"</value>
  Public Property Active() As Boolean Implements IRTChannel.Active
    Get
      Return m_bActive
    End Get
    Set(ByVal Value As Boolean)
      m_bActive = Value
    End Set
  End Property

  ''' <summary>
  ''' Channel's identifier
  ''' </summary>
  ''' <value>Channel's Id</value>
  Public ReadOnly Property ChannelId() As String Implements IRTChannel.ChannelId
    Get
      ' Requires a channel parameter with an FDT channel element; a Nothing parameter makes
      ' every Id-based member fail.
      Return m_ChannelParameter.FDTChannelElement.Id
    End Get
  End Property


  ''' <summary>
  ''' Return the Bus Category
  ''' </summary>
  ''' <value>Channel's Bus Category</value>
  Public ReadOnly Property BusCategory() As String Implements IRTChannel.BusCategory
    Get
      Return m_ChannelParameter.FDTChannelTypeElement.GatewayBusCategory
    End Get
  End Property
#End Region

#Region "Public methods implementing IRTChannel interface"
  ''' <summary>
  ''' Return the communication parameters for the current channel
  ''' </summary>
  ''' <param name="parameterPath">Not used</param>
  ''' <param name="protocolId">Not used</param>
  ''' <returns>Xml string describing the parameters</returns>
  Public Function Fdt100GetChannelParameters(ByVal parameterPath As String, _
                                             ByVal protocolId As String) As String Implements IRTChannel.Fdt100GetChannelParameters
    ' Both arguments are ignored; the whole parameter set is returned as XML.
    Return m_ChannelParameter.CreateXML(m_RtContext)
  End Function


  ''' <summary>
  ''' Returns the current channel's DTM path
  ''' </summary>
  ''' <returns>Channel's fdt100 path</returns>
  Public Function Fdt100GetChannelPath() As String Implements IRTChannel.Fdt100GetChannelPath
    ' Example: system tag "Dev1" and channel "Ch1" give "Dev1/Ch1".
    Return m_RtContext.SystemTag + "/" + m_ChannelParameter.FDTChannelElement.Id
  End Function

  ''' <summary>
  ''' Update the communication parameter for the given channel
  ''' </summary>
  ''' <param name="parameterPath">Not used by the method, but part of the interface</param>
  ''' <param name="protocolId">Not used by the method, but part of the interface</param>
  ''' <param name="XmlDocument">Xml string describing the parameters</param>
  ''' <returns>True if the parameters could be set. False else.</returns>
  Public Function Fdt100SetChannelParameters(ByVal parameterPath As String, _
                                                          ByVal protocolId As String, _
                                                          ByVal XmlDocument As String) As Boolean Implements IRTChannel.Fdt100SetChannelParameters
    'returns false is the channel parameters are locked
    Dim DataModel As Business.CDtmDataModel = CType(m_RtContext.DataModel, Business.CDtmDataModel)
    ' The data model must be a CDtmDataModel, or the cast throws. While communication parameters
    ' are modified, new parameters are refused with False.
    If DataModel.IsCommunicationParameterModified() Then
      Return False
    End If

    ' On a failed read neither the locks nor the persist state change.
    Dim bRc As Boolean = Me.m_ChannelParameter.ReadXML(XmlDocument, Me.m_RtContext)
    If bRc Then
      'update locks first
      DataModel.UpdateCommuncicationParameterLocks()

      'then set dirty bit
      m_RtContext.DtmDataState.DataPersistState = IRTPersist.RTDataPersistState.Dirty
    End If

    Return bRc
  End Function
#End Region

#Region "Persistence management"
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
    Dim key As String = ChannelPropbagPrefix + Me.ChannelId
    ' A channel missing from the bag loads as inactive.
    Me.Active = CType(aPropBag.ReadProperty(key + CRTChannelParameter.ACTIVE_KEY, False), Boolean)

    'persist channel parameters
    Me.ChannelParameter.ReadFromPropBag(aPropBag, key)
  End Sub

  ''' <summary>
  ''' Write this object to a property bag
  ''' </summary>
  ''' <param name="aPropBag">Target property bag</param>
  Public Sub WriteToPropBag(ByVal aPropBag As CRTPropertyBag) Implements IRTPersist.WriteToPropBag
    Dim key As String = ChannelPropbagPrefix + Me.ChannelId
    aPropBag.WriteProperty(key + CRTChannelParameter.ACTIVE_KEY, Me.Active, Nothing)

    'persist channel parameters
    Me.ChannelParameter.WriteToPropBag(aPropBag, key)
  End Sub
#End Region

  ''' <summary>
  ''' Inherited classes may access the channel parameter object
  ''' </summary>
  Public ReadOnly Property ChannelParameter() As CRTChannelParameter
    Get
      Return Me.m_ChannelParameter
    End Get
  End Property
End Class
