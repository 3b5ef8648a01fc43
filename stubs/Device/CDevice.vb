' Stand-in for the field device: it keeps its parameter values and answers the request frames of the HART plug-in.
Imports MIDETRA.DTM.FDT.Runtime.Comm

Namespace DeviceStandIn

    ''' <summary>
    ''' A device at a polling address. Its commands and parameters are those of the device
    ''' description; a request is address, command number and request data, the answer address,
    ''' command number, status and response data (numbers big endian, of Length 3 three bytes;
    ''' bit enumerators least significant byte first; dates day, month, year - 1900; texts ASCII
    ''' of the parameter's Length padded with NUL, or as long as they are without one; hex strings
    ''' Length bytes).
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
                Values(lItem.GetAttribute("Name")) = Read(lRequest, Parameter(lItem.GetAttribute("Name")))
            Next
            For Each lItem As System.Xml.XmlElement In lCommand.SelectNodes("Response/Parameter")
                Write(lAnswer, Parameter(lItem.GetAttribute("Name")), Values(lItem.GetAttribute("Name")))
            Next
            Return lAnswer.Bytes
        End Function

        Private Shared Function Length(ByVal aDesc As System.Xml.XmlElement) As Integer
            Dim lnLength As Integer
            Integer.TryParse(aDesc.GetAttribute("Length"), lnLength)
            Return lnLength
        End Function

        Private Shared Function Read(ByVal aStream As CRTByteStream, ByVal aDesc As System.Xml.XmlElement) As Object
            Dim lbBits As Boolean = (aDesc.GetAttribute("FdtType") = "bitEnumerator")
            Dim lb3 As Boolean = (Length(aDesc) = 3)
            Select Case TypeOf_(aDesc)
                Case TypeCode.SByte : Return CSByte(aStream.ReadI1(False))
                Case TypeCode.Byte : Return aStream.ReadUI1(False)
                Case TypeCode.Int16 : Return aStream.ReadI2(lbBits, False)
                Case TypeCode.UInt16 : Return CUShort(aStream.ReadUI2(lbBits, False))
                Case TypeCode.Int32 : Return If(lb3, aStream.ReadI3(lbBits, False), aStream.ReadI4(lbBits, False))
                Case TypeCode.UInt32 : Return CUInt(If(lb3, aStream.ReadUI3(lbBits, False), aStream.ReadUI4(lbBits, False)))
                Case TypeCode.Single : Return aStream.ReadSingle(False, False)
                Case TypeCode.Double : Return aStream.ReadDouble(False, False)
                Case TypeCode.DateTime
                    Dim lDate As Byte() = aStream.ReadBytes(3)
                    Return New Date(1900 + lDate(2), lDate(1), lDate(0))
            End Select
            If aDesc.GetAttribute("FdtType") = "hexString" Then Return CRTConvStr.ByteArrayToHexStr(aStream.ReadBytes(Length(aDesc)))
            Return aStream.ReadString(CRTByteStream.RTByteStreamStringCoding.RTAsciiString, Length(aDesc), True, ControlChars.NullChar, True, True)
        End Function

        Private Shared Sub Write(ByVal aStream As CRTByteStream, ByVal aDesc As System.Xml.XmlElement, ByVal aValue As Object)
            Dim lbBits As Boolean = (aDesc.GetAttribute("FdtType") = "bitEnumerator")
            Dim lb3 As Boolean = (Length(aDesc) = 3)
            Select Case TypeOf_(aDesc)
                Case TypeCode.SByte : aStream.WriteI1(CShort(aValue), False)
                Case TypeCode.Byte : aStream.WriteUI1(CByte(aValue), False)
                Case TypeCode.Int16 : aStream.WriteI2(CShort(aValue), lbBits, False)
                Case TypeCode.UInt16 : aStream.WriteUI2(CInt(aValue), lbBits, False)
                Case TypeCode.Int32 : If lb3 Then aStream.WriteI3(CInt(aValue), lbBits, False) Else aStream.WriteI4(CInt(aValue), lbBits, False)
                Case TypeCode.UInt32 : If lb3 Then aStream.WriteUI3(CInt(aValue), lbBits, False) Else aStream.WriteUI4(CLng(aValue), lbBits, False)
                Case TypeCode.Single : aStream.WriteSingle(CSng(aValue), False, False)
                Case TypeCode.Double : aStream.WriteDouble(CDbl(aValue), False, False)
                Case TypeCode.DateTime
                    Dim lDate As Date = CDate(aValue)
                    aStream.WriteBytes(New Byte() {CByte(lDate.Day), CByte(lDate.Month), CByte(lDate.Year - 1900)}, 3)
                Case Else
                    If aDesc.GetAttribute("FdtType") = "hexString" Then
                        aStream.WriteBytes(CRTConvStr.HexStrToByteArray(CStr(aValue), True), Length(aDesc))
                    Else
                        aStream.WriteString(CStr(aValue), CRTByteStream.RTByteStreamStringCoding.RTAsciiString, If(Length(aDesc) > 0, Length(aDesc), CStr(aValue).Length), True, True, ControlChars.NullChar, True)
                    End If
            End Select
        End Sub

    End Class

End Namespace
