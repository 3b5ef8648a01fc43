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
        ''' (write order) the device; a complete order requests every parameter of the mirror.
        ''' </summary>
        Friend Function CreateCommandList(ByVal aOrder As Global.MIDETRA.DTM.Model.DataModel.COrder) As CAsyncCommandList
            Dim lTransIds As New ICS.Libraries.ProcessModel.CProcessTransIdList
            lTransIds.Names.UnionWith(m_Mirror.ParameterNames)
            Dim lList As New CAsyncCommandList(aOrder, lTransIds)
            For Each lDesc As System.Xml.XmlElement In m_Mirror.Commands
                If (lDesc.GetAttribute("Access") = "Write") = aOrder.IsWrite Then lList.Add(New CCommand(lDesc, m_Mirror, lTransIds))
            Next
            Return lList
        End Function

        ''' <summary>
        ''' Returns the commands that read the parts of aCommand not in aTransIdList, and sets
        ''' aNotRequested to the ids of those parts.
        ''' </summary>
        Public Function GetNotRequested(ByVal aCommand As CCommand, _
                                        ByVal aTransIdList As ICS.Libraries.ProcessModel.CProcessTransIdList, _
                                        ByRef aNotRequested As ICS.Libraries.ProcessModel.CProcessTransIdList) As CCommandList
            Throw New NotImplementedException()
        End Function

    End Class

End Namespace
