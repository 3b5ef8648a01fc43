' Stand-in for the outside assembly MIDETRA.DTM.Model.CommunicationModel: the communication module that splits commands.
Namespace MIDETRA.DTM.Model.CommunicationModel

    Public Class CCommunicationModule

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
