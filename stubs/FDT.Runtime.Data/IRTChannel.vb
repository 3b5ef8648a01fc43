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

        ''' <summary>
        ''' The channel's settings: the attributes of its FDTChannel element besides id.
        ''' </summary>
        Private ReadOnly m_Settings As New System.Collections.Generic.Dictionary(Of String, String)

        ''' <summary>
        ''' The parameters as &lt;FDTChannel id="..." setting="..."&gt;&lt;FDTChannelType gatewayBusCategory="..."/&gt;&lt;/FDTChannel&gt;.
        ''' </summary>
        Public Function CreateXML(ByVal aRTContext As CRTContext) As String
            Dim lDocument As New System.Xml.XmlDocument()
            Dim lChannel As System.Xml.XmlElement = CType(lDocument.AppendChild(lDocument.CreateElement("FDTChannel")), System.Xml.XmlElement)
            lChannel.SetAttribute("id", m_ChannelElement.Id)
            For Each lSetting As System.Collections.Generic.KeyValuePair(Of String, String) In m_Settings
                lChannel.SetAttribute(lSetting.Key, lSetting.Value)
            Next
            CType(lChannel.AppendChild(lDocument.CreateElement("FDTChannelType")), System.Xml.XmlElement).SetAttribute("gatewayBusCategory", m_ChannelTypeElement.GatewayBusCategory)
            Return lDocument.OuterXml
        End Function

        ''' <summary>
        ''' Takes the settings from an FDTChannel document of this channel's id; False (nothing
        ''' taken) for another channel or text that is no such document.
        ''' </summary>
        Public Function ReadXML(ByVal aXmlDocument As String, ByVal aRTContext As CRTContext) As Boolean
            Dim lDocument As New System.Xml.XmlDocument()
            Try
                lDocument.LoadXml(aXmlDocument)
            Catch ex As System.Xml.XmlException
                Return False
            End Try
            Dim lChannel As System.Xml.XmlElement = lDocument.DocumentElement
            If lChannel.LocalName <> "FDTChannel" OrElse lChannel.GetAttribute("id") <> m_ChannelElement.Id Then Return False
            m_Settings.Clear()
            For Each lAttribute As System.Xml.XmlAttribute In lChannel.Attributes
                If lAttribute.Name <> "id" Then m_Settings(lAttribute.Name) = lAttribute.Value
            Next
            Return True
        End Function

        ''' <summary>
        ''' The parameters are kept as their XML under aKey + ".Parameters".
        ''' </summary>
        Public Sub ReadFromPropBag(ByVal aPropBag As CRTPropertyBag, ByVal aKey As String)
            Dim lXml As Object = aPropBag.ReadProperty(aKey & ".Parameters", Nothing)
            If lXml IsNot Nothing Then ReadXML(CStr(lXml), Nothing)
        End Sub

        Public Sub WriteToPropBag(ByVal aPropBag As CRTPropertyBag, ByVal aKey As String)
            aPropBag.WriteProperty(aKey & ".Parameters", CreateXML(Nothing))
        End Sub

    End Class

End Namespace
