' Stand-in for the outside assembly MIDETRA.DTM.FDT.Runtime: the channel interfaces and the channel parameter object.
Namespace MIDETRA.DTM.FDT.Runtime

    Public Interface IRTChannel
        Property Active() As Boolean
        ReadOnly Property ChannelId() As String
        ReadOnly Property BusCategory() As String
        Function Fdt100GetChannelParameters(ByVal parameterPath As String, ByVal protocolId As String) As String
        Function Fdt100GetChannelPath() As String
        Function Fdt100SetChannelParameters(ByVal parameterPath As String, ByVal protocolId As String, ByVal XmlDocument As String) As Boolean
    End Interface

    Public Interface IRTChannelList
        Function First() As IRTChannel
        Function NextOf(ByVal aCurrent As IRTChannel) As IRTChannel
    End Interface

    ''' <summary>
    ''' The communication parameters of one channel: its FDT channel element (Id) and channel type
    ''' element (gateway bus category), as XML and in the property bag.
    ''' </summary>
    Public Class CRTChannelParameter

        ''' <summary>
        ''' Appended to a channel's property-bag key to store its active flag.
        ''' </summary>
        Public Const ACTIVE_KEY As String = ".Active"

        Public Class RTChannelElement
            Public Id As String
        End Class

        Public Class RTChannelTypeElement
            Public GatewayBusCategory As String
        End Class

        Private ReadOnly m_ChannelElement As New RTChannelElement
        Private ReadOnly m_ChannelTypeElement As New RTChannelTypeElement

        Public ReadOnly Property FDTChannelElement() As RTChannelElement
            Get
                Return m_ChannelElement
            End Get
        End Property

        Public ReadOnly Property FDTChannelTypeElement() As RTChannelTypeElement
            Get
                Return m_ChannelTypeElement
            End Get
        End Property

        Public Function CreateXML(ByVal aRTContext As CRTContext) As String
            Throw New NotImplementedException()
        End Function

        Public Function ReadXML(ByVal aXmlDocument As String, ByVal aRTContext As CRTContext) As Boolean
            Throw New NotImplementedException()
        End Function

        Public Sub ReadFromPropBag(ByVal aPropBag As CRTPropertyBag, ByVal aKey As String)
            Throw New NotImplementedException()
        End Sub

        Public Sub WriteToPropBag(ByVal aPropBag As CRTPropertyBag, ByVal aKey As String)
            Throw New NotImplementedException()
        End Sub

    End Class

End Namespace
