' Stand-in for the outside assembly MIDETRA.DTM.Model.CommunicationModel: a protocol independent device command.
Namespace MIDETRA.DTM.Model.CommunicationModel

    Public Class CCommand

        Public Enum eClass
            eANY
        End Enum

        Public Enum eType
            eRead
            eWrite
        End Enum

        Private m_Status As CCommandStatus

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
                Throw New NotImplementedException()
            End Get
        End Property

        Public ReadOnly Property Address() As Object
            Get
                Throw New NotImplementedException()
            End Get
        End Property

        Public ReadOnly Property ResponseCode() As ICS.Libraries.ProcessModel.CProcessTagErrorCode
            Get
                Throw New NotImplementedException()
            End Get
        End Property

        Public Function RequestCount(ByVal aDownload As Boolean) As Integer
            Throw New NotImplementedException()
        End Function

        Public Function GetRequest(ByVal aDownload As Boolean, ByVal aIndex As Integer) As CCommandParameter
            Throw New NotImplementedException()
        End Function

        Public Function ResponseCount(ByVal aDownload As Boolean) As Integer
            Throw New NotImplementedException()
        End Function

        Public Function GetResponse(ByVal aDownload As Boolean, ByVal aIndex As Integer) As CCommandParameter
            Throw New NotImplementedException()
        End Function

        Public Function IsValidSize(ByVal aDownload As Boolean, ByVal aSize As Integer) As Boolean
            Throw New NotImplementedException()
        End Function

        Public Function IsTypeOf(ByVal aType As eType) As Boolean
            Throw New NotImplementedException()
        End Function

        Public Function IsCompletely(ByVal aTransIdList As ICS.Libraries.ProcessModel.CProcessTransIdList) As Boolean
            Throw New NotImplementedException()
        End Function

        Public Sub SetValue(ByVal aTransId As ICS.Libraries.ProcessModel.IProcessTransId, ByVal aValue As ICS.Libraries.ProcessModel.CProcessValue)
            Throw New NotImplementedException()
        End Sub

    End Class

End Namespace
