' Stand-in for the outside assembly MIDETRA.DTM.Model.CommunicationModel: the communication module that splits commands.
Namespace MIDETRA.DTM.Model.CommunicationModel

    ''' <summary>
    ''' The commands of the device description, made into command lists for the orders.
    ''' </summary>
    Public Class CCommunicationModule

        Private ReadOnly m_Mirror As Global.MIDETRA.DTM.Model.DataServer.CMirror

        Friend Sub New(ByVal aMirror As Global.MIDETRA.DTM.Model.DataServer.CMirror)
            m_Mirror = aMirror
        End Sub

        ''' <summary>
        ''' The order's list of the description's commands that read (read order) or write
        ''' (write order) the device; a complete order requests every parameter of the mirror,
        ''' another the parameters named "Block.Name" in aNames, and takes the commands that
        ''' carry one of them.
        ''' </summary>
        Friend Function CreateCommandList(ByVal aOrder As Global.MIDETRA.DTM.Model.DataModel.COrder, Optional ByVal aNames As System.Collections.Generic.IEnumerable(Of String) = Nothing) As CAsyncCommandList
            Dim lTransIds As New ICS.Libraries.ProcessModel.CProcessTransIdList
            lTransIds.Names.UnionWith(If(aNames, m_Mirror.ParameterNames))
            Dim lList As New CAsyncCommandList(aOrder, lTransIds)
            For Each lDesc As System.Xml.XmlElement In m_Mirror.Commands
                If (lDesc.GetAttribute("Access") = "Write") = aOrder.IsWrite AndAlso Carries(lDesc, lTransIds.Names) Then lList.Add(New CCommand(lDesc, m_Mirror, lTransIds))
            Next
            Return lList
        End Function

        ''' <summary>
        ''' True when a Parameter item of the command's request or response is one of the names.
        ''' </summary>
        Private Shared Function Carries(ByVal aDesc As System.Xml.XmlElement, ByVal aNames As System.Collections.Generic.ICollection(Of String)) As Boolean
            For Each lItem As System.Xml.XmlElement In aDesc.SelectNodes("Request/Parameter|Response/Parameter")
                If aNames.Contains(lItem.GetAttribute("Name")) Then Return True
            Next
            Return False
        End Function

        ''' <summary>
        ''' Returns the commands that read the parts of aCommand not in aTransIdList, and sets
        ''' aNotRequested to the ids of those parts.
        ''' </summary>
        Public Function GetNotRequested(ByVal aCommand As CCommand, _
                                        ByVal aTransIdList As ICS.Libraries.ProcessModel.CProcessTransIdList, _
                                        ByRef aNotRequested As ICS.Libraries.ProcessModel.CProcessTransIdList) As CCommandList
            aNotRequested = New ICS.Libraries.ProcessModel.CProcessTransIdList
            For lIndex As Integer = 0 To aCommand.RequestCount(False) - 1
                If aCommand.GetRequest(False, lIndex).NotRequested Then aNotRequested.Names.Add(aCommand.GetRequest(False, lIndex).ServerKey)
            Next
            For lIndex As Integer = 0 To aCommand.ResponseCount(False) - 1
                If aCommand.GetResponse(False, lIndex).NotRequested Then aNotRequested.Names.Add(aCommand.GetResponse(False, lIndex).ServerKey)
            Next
            Dim lCommands As New CCommandList
            For Each lDesc As System.Xml.XmlElement In m_Mirror.Commands
                If lDesc.GetAttribute("Access") = "Read" AndAlso Carries(lDesc, aNotRequested.Names) Then lCommands.Add(New CCommand(lDesc, m_Mirror, aTransIdList))
            Next
            Return lCommands
        End Function

    End Class

End Namespace
