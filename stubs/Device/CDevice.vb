' Stand-in for the field device: it keeps its parameter values and answers the request frames of the HART plug-in.
Imports MIDETRA.DTM.FDT.Runtime.Comm

Namespace DeviceStandIn

    ''' <summary>
    ''' A device at a polling address. Its commands and parameters are those of the device
    ''' description; a request is address, command number and request data, the answer address,
    ''' command number, status and response data (numbers big endian, texts ASCII of the
    ''' parameter's Length, padded with NUL).
    ''' </summary>
    Public Class CDevice

        Private ReadOnly m_Description As New System.Xml.XmlDocument
        Private ReadOnly m_Address As Byte

        ''' <summary>
        ''' The values by "Block.Name", at first the description's defaults.
        ''' </summary>
        Public ReadOnly Property Values As New Dictionary(Of String, Object)

        ''' <summary>
        ''' A status other than 0 is answered to every request, without data (as 64 is to an
        ''' unknown command).
        ''' </summary>
        Public Property FailStatus As Byte

        ''' <summary>
        ''' So many requests are answered busy (status 32) before the device serves again.
        ''' </summary>
        Public Property BusyAnswers As Integer

        ''' <summary>
        ''' The device does not answer.
        ''' </summary>
        Public Property Silent As Boolean

        ''' <summary>
        ''' The requests it got, in order.
        ''' </summary>
        Public ReadOnly Property Requests As New List(Of Byte())

        Public Sub New(ByVal aDescriptionPath As String, ByVal aAddress As Byte)
            m_Description.Load(aDescriptionPath)
            m_Address = aAddress
            For Each lParameter As System.Xml.XmlElement In m_Description.SelectNodes("/DataModel/Blocks/Block/Parameter")
                Values(Name(lParameter)) = Convert.ChangeType(lParameter.GetAttribute("Default"), TypeOf_(lParameter), Globalization.CultureInfo.InvariantCulture)
            Next
        End Sub

        Private Shared Function Name(ByVal aParameter As System.Xml.XmlElement) As String
            Return CType(aParameter.ParentNode, System.Xml.XmlElement).GetAttribute("Name") & "." & aParameter.GetAttribute("Name")
        End Function

        Private Shared Function TypeOf_(ByVal aParameter As System.Xml.XmlElement) As TypeCode
            Return CType([Enum].Parse(GetType(TypeCode), aParameter.GetAttribute("Type")), TypeCode)
        End Function

        Private Function Parameter(ByVal astrName As String) As System.Xml.XmlElement
            Dim lParts As String() = astrName.Split("."c)
            Return CType(m_Description.SelectSingleNode("/DataModel/Blocks/Block[@Name='" & lParts(0) & "']/Parameter[@Name='" & lParts(1) & "']"), System.Xml.XmlElement)
        End Function

        ''' <summary>
        ''' The answer to a request frame; Nothing when silent or addressed to another device.
        ''' A read command answers its response parameters' values, a write command takes its
        ''' request parameters' values.
        ''' </summary>
        Public Function Answer(ByVal aRequest As Byte()) As Byte()
            Requests.Add(aRequest)
            Dim lRequest As New CRTByteStream(aRequest)
            If Silent OrElse lRequest.ReadUI1(False) <> m_Address Then Return Nothing
            Dim lnCommand As Byte = lRequest.ReadUI1(False)
            Dim lAnswer As New CRTByteStream
            lAnswer.WriteUI1(m_Address, False)
            lAnswer.WriteUI1(lnCommand, False)
            Dim lCommand As System.Xml.XmlElement = CType(m_Description.SelectSingleNode("/DataModel/Commands/Command[@Address='" & lnCommand & "']"), System.Xml.XmlElement)
            Dim lnStatus As Byte = 0
            If lCommand Is Nothing Then
                lnStatus = 64
            ElseIf FailStatus <> 0 Then
                lnStatus = FailStatus
            ElseIf BusyAnswers > 0 Then
                BusyAnswers -= 1
                lnStatus = 32
            End If
            lAnswer.WriteUI1(lnStatus, False)
            If lnStatus <> 0 Then Return lAnswer.Bytes
            For Each lItem As System.Xml.XmlElement In lCommand.SelectNodes("Request/Parameter")
                Dim lDesc As System.Xml.XmlElement = Parameter(lItem.GetAttribute("Name"))
                Select Case TypeOf_(lDesc)
                    Case TypeCode.Byte : Values(lItem.GetAttribute("Name")) = lRequest.ReadUI1(False)
                    Case TypeCode.Single : Values(lItem.GetAttribute("Name")) = lRequest.ReadSingle(False, False)
                    Case Else : Values(lItem.GetAttribute("Name")) = lRequest.ReadString(CRTByteStream.RTByteStreamStringCoding.RTAsciiString, CInt(lDesc.GetAttribute("Length")), True, ControlChars.NullChar, True, True)
                End Select
            Next
            For Each lItem As System.Xml.XmlElement In lCommand.SelectNodes("Response/Parameter")
                Dim lDesc As System.Xml.XmlElement = Parameter(lItem.GetAttribute("Name"))
                Dim lValue As Object = Values(lItem.GetAttribute("Name"))
                Select Case TypeOf_(lDesc)
                    Case TypeCode.Byte : lAnswer.WriteUI1(CByte(lValue), False)
                    Case TypeCode.Single : lAnswer.WriteSingle(CSng(lValue), False, False)
                    Case Else : lAnswer.WriteString(CStr(lValue), CRTByteStream.RTByteStreamStringCoding.RTAsciiString, CInt(lDesc.GetAttribute("Length")), True, True, ControlChars.NullChar, True)
                End Select
            Next
            Return lAnswer.Bytes
        End Function

    End Class

End Namespace
