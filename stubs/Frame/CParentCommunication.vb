' Stand-in for the frame's parent communication channel: it passes the DTM's requests to the device and reports answers and aborts back.
Namespace FrameStandIn

    ''' <summary>
    ''' The channel of a parent (e.g. a HART modem) to one device. Requests wait until the frame
    ''' delivers them (Deliver); each answer, or Nothing when the device does not answer, goes
    ''' back through the events object that came with the request.
    ''' </summary>
    Public Class CParentCommunication
        Implements Jigfdt.Fdt100.IFdtCommunication

        Private ReadOnly m_Device As DeviceStandIn.CDevice
        Private ReadOnly m_ProtocolIds As String()
        Private ReadOnly m_Pending As New Queue(Of System.Tuple(Of Jigfdt.Fdt100.IFdtCommunicationEvents, String, Byte()))
        Private m_Events As Jigfdt.Fdt100.IFdtCommunicationEvents

        Public Sub New(ByVal aDevice As DeviceStandIn.CDevice, ByVal ParamArray aProtocolIds As String())
            m_Device = aDevice
            m_ProtocolIds = aProtocolIds
        End Sub

        ''' <summary>
        ''' The supported protocols as FDT XML, one SupportedProtocol element per protocol id.
        ''' </summary>
        Public Function GetSupportedProtocols() As String Implements Jigfdt.Fdt100.IFdtCommunication.GetSupportedProtocols
            Dim lDocument As New System.Xml.XmlDocument
            Dim lRoot As System.Xml.XmlElement = CType(lDocument.AppendChild(lDocument.CreateElement("fdt", "SupportedProtocols", "x-schema:FDTDataTypesSchema.xml")), System.Xml.XmlElement)
            For Each lstrId As String In m_ProtocolIds
                CType(lRoot.AppendChild(lDocument.CreateElement("fdt", "SupportedProtocol", lRoot.NamespaceURI)), System.Xml.XmlElement).SetAttribute("protocolId", lRoot.NamespaceURI, lstrId)
            Next
            Return lDocument.OuterXml
        End Function

        Public Function TransactionRequest(ByVal callback As Jigfdt.Fdt100.IFdtCommunicationEvents, ByVal invokeId As String, ByVal data As Byte()) As Boolean Implements Jigfdt.Fdt100.IFdtCommunication.TransactionRequest
            m_Events = callback
            m_Pending.Enqueue(System.Tuple.Create(callback, invokeId, data))
            Return True
        End Function

        ''' <summary>
        ''' Passes the waiting requests to the device and reports each answer, also of requests
        ''' made meanwhile.
        ''' </summary>
        Public Sub Deliver()
            While m_Pending.Count > 0
                Dim lRequest As System.Tuple(Of Jigfdt.Fdt100.IFdtCommunicationEvents, String, Byte()) = m_Pending.Dequeue()
                lRequest.Item1.OnTransactionResponse(lRequest.Item2, m_Device.Answer(lRequest.Item3))
            End While
        End Sub

        ''' <summary>
        ''' The connection to the device is lost: waiting requests are dropped and the DTM that
        ''' sent the last request hears of the abort.
        ''' </summary>
        Public Sub Abort()
            m_Pending.Clear()
            If m_Events IsNot Nothing Then m_Events.OnAbort("Parent")
        End Sub

    End Class

End Namespace
