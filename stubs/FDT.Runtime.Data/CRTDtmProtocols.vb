' Stand-in for the outside assembly MIDETRA.DTM.FDT.Runtime: the supported protocols document of a communication channel and the FDT parameter helpers.
Namespace MIDETRA.DTM.FDT.Runtime

    ''' <summary>
    ''' The protocols a communication channel supports, read from its XML document.
    ''' </summary>
    Public Class CRTDtmProtocols

        Private m_BusCategories() As String

        ''' <summary>
        ''' Takes the protocolId attribute of every SupportedProtocol element (any namespace);
        ''' False when the text is no XML or names no protocol.
        ''' </summary>
        Public Function ReadXML(ByVal aXmlDocument As String, ByVal aRTContext As CRTContext) As Boolean
            Dim lDocument As New System.Xml.XmlDocument
            Try
                lDocument.LoadXml(aXmlDocument)
            Catch ex As System.Xml.XmlException
                aRTContext.Tracer.ReportException(ex)
                Return False
            End Try
            Dim lIds As New System.Collections.Generic.List(Of String)
            For Each lId As System.Xml.XmlAttribute In lDocument.SelectNodes("//*[local-name()='SupportedProtocol']/@*[local-name()='protocolId']")
                lIds.Add(lId.Value)
            Next
            m_BusCategories = lIds.ToArray()
            Return lIds.Count > 0
        End Function

        ''' <summary>
        ''' The bus category ids of the supported protocols, as ReadXML found them.
        ''' </summary>
        Public ReadOnly Property BusCategories() As String()
            Get
                Return m_BusCategories
            End Get
        End Property

    End Class

    Public Class CRTDtmParameters

        ''' <summary>
        ''' True if the semantic domain is one of the FDT application domains (a name starting
        ''' with "FDT", e.g. "FDT" or "FDT_HART").
        ''' </summary>
        Public Shared Function IsFDTApplicationDomain(ByVal aDomain As String) As Boolean
            Return aDomain IsNot Nothing AndAlso aDomain.StartsWith("FDT", StringComparison.Ordinal)
        End Function

    End Class

End Namespace
