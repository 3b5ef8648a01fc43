' Stand-in for the outside assembly MIDETRA.DTM.Model.CommunicationModel: a protocol independent device command.
Namespace MIDETRA.DTM.Model.CommunicationModel

    ''' <summary>
    ''' A command of the description (Commands/Command) made for one order: its request and
    ''' response parameters, the status and response code of its last execution.
    ''' </summary>
    Public Class CCommand

        Public Enum eClass
            eANY
        End Enum

        ''' <summary>
        ''' Named from the mirror's side: eRead reads its request values from the mirror (a write
        ''' to the device, Access="Write"); eWrite writes its response values into the mirror (a
        ''' read from the device, Access="Read").
        ''' </summary>
        Public Enum eType
            eRead
            eWrite
        End Enum

        Private m_Status As CCommandStatus
        Private ReadOnly m_Desc As System.Xml.XmlElement
        Private ReadOnly m_Requests As New System.Collections.Generic.List(Of CCommandParameter)
        Private ReadOnly m_Responses As New System.Collections.Generic.List(Of CCommandParameter)

        ''' <summary>
        ''' Request and response items become command parameters: a Parameter item names a mirror
        ''' parameter, a Com item one that only the command carries. A mirror parameter not in
        ''' the order's list is not requested.
        ''' </summary>
        Friend Sub New(ByVal aDesc As System.Xml.XmlElement, ByVal aMirror As Global.MIDETRA.DTM.Model.DataServer.CMirror, ByVal aTransIdList As ICS.Libraries.ProcessModel.CProcessTransIdList)
            m_Desc = aDesc
            For Each lItem As System.Xml.XmlElement In aDesc.SelectNodes("Request/*|Response/*")
                Dim lstrName As String = lItem.GetAttribute("Name")
                Dim lParameter As CCommandParameter
                If lItem.LocalName = "Com" Then
                    lParameter = New CCommandParameter(aMirror.GetComParameter(ID & "." & lstrName), ID & "." & lstrName, False)
                Else
                    lParameter = New CCommandParameter(aMirror.GetParameter(lstrName), lstrName, Not aTransIdList.Names.Contains(lstrName))
                End If
                If CType(lItem.ParentNode, System.Xml.XmlElement).LocalName = "Request" Then m_Requests.Add(lParameter) Else m_Responses.Add(lParameter)
            Next
        End Sub

        ''' <summary>Status of the last execution; Nothing until one is set.</summary>
        Public Property Status() As CCommandStatus
            Get
                Return m_Status
            End Get
            Set(ByVal Value As CCommandStatus)
                m_Status = Value
            End Set
        End Property

        Public ReadOnly Property ID() As String
            Get
                Return m_Desc.GetAttribute("Name")
            End Get
        End Property

        Public ReadOnly Property Address() As Object
            Get
                Return Integer.Parse(m_Desc.GetAttribute("Address"))
            End Get
        End Property

        ''' <summary>
        ''' The device's response code to the last execution, as the protocol classed it.
        ''' </summary>
        Public Property ResponseCode() As ICS.Libraries.ProcessModel.CProcessTagErrorCode

        Public Function RequestCount(ByVal aDownload As Boolean) As Integer
            Return m_Requests.Count
        End Function

        Public Function GetRequest(ByVal aDownload As Boolean, ByVal aIndex As Integer) As CCommandParameter
            Return m_Requests(aIndex)
        End Function

        Public Function ResponseCount(ByVal aDownload As Boolean) As Integer
            Return m_Responses.Count
        End Function

        Public Function GetResponse(ByVal aDownload As Boolean, ByVal aIndex As Integer) As CCommandParameter
            Return m_Responses(aIndex)
        End Function

        ''' <summary>
        ''' True when aSize is the size of the whole response.
        ''' </summary>
        Public Function IsValidSize(ByVal aDownload As Boolean, ByVal aSize As Integer) As Boolean
            Dim lnSize As Integer = 0
            For Each lParameter As CCommandParameter In m_Responses
                lnSize += lParameter.DataType.SizeOf
            Next
            Return aSize = lnSize
        End Function

        Public Function IsTypeOf(ByVal aType As eType) As Boolean
            Return (aType = eType.eRead) = (m_Desc.GetAttribute("Access") = "Write")
        End Function

        ''' <summary>
        ''' True when the order requests every mirror parameter of the command.
        ''' </summary>
        Public Function IsCompletely(ByVal aTransIdList As ICS.Libraries.ProcessModel.CProcessTransIdList) As Boolean
            Return Not m_Requests.Concat(m_Responses).Any(Function(aParameter) aParameter.NotRequested)
        End Function

        ''' <summary>
        ''' The parameter of that id (a block's "Block.Name") takes the value as its device value.
        ''' </summary>
        Public Sub SetValue(ByVal aTransId As ICS.Libraries.ProcessModel.IProcessTransId, ByVal aValue As ICS.Libraries.ProcessModel.CProcessValue)
            Dim lValue As Object = Nothing
            If aValue Is Nothing OrElse Not aValue.GetValue(lValue) Then Return
            For Each lParameter As CCommandParameter In m_Requests.Concat(m_Responses)
                If lParameter.ServerKey = CType(aTransId, ICS.Libraries.ProcessModel.CProcessTagName).FullName Then lParameter.DeviceValue = lParameter.ToDeviceValue(lValue)
            Next
        End Sub

        ''' <summary>
        ''' After the order: every requested parameter takes the status (an error, or none for
        ''' status 0; a status that is the device's response code is its command error, any other
        ''' a communication error); with abCommit and status 0 the received values go into them.
        ''' The parameters the order did not request stay as they are. Returns how many values changed.
        ''' </summary>
        Friend Function Complete(ByVal abCommit As Boolean) As Integer
            If m_Status Is Nothing Then Return 0
            Dim lnChanged As Integer = 0
            Dim lbAnswered As Boolean = ResponseCode IsNot Nothing AndAlso ResponseCode.Code = m_Status.CommunicationStatus
            For Each lParameter As CCommandParameter In m_Requests.Concat(m_Responses)
                If Not lParameter.NotRequested AndAlso lParameter.Complete(m_Status, abCommit, lbAnswered) Then lnChanged += 1
            Next
            Return lnChanged
        End Function

    End Class

End Namespace
