' Stand-in for the outside assembly MIDETRA.DTM.Model.CommunicationModel: a list of device commands and its transaction result.
Namespace MIDETRA.DTM.Model.CommunicationModel

    Public Class CCommandList

        ''' <summary>
        ''' Result of a transaction. The Tr* names and the later names share one value where
        ''' they mean the same.
        ''' </summary>
        Public Enum eTransResult
            TrNone
            TrCorrect
            TrCommunicationError
            TrDeviceError
            NotProcessed = TrNone
            Succeeded = TrCorrect
            FailedMaxRetryCount = TrCommunicationError
        End Enum

        Private ReadOnly m_Commands As New System.Collections.Generic.List(Of CCommand)

        Public ReadOnly Property Count() As Integer
            Get
                Return m_Commands.Count
            End Get
        End Property

        Public ReadOnly Property [Me](ByVal aIndex As Integer) As CCommand
            Get
                Return m_Commands(aIndex)
            End Get
        End Property

        Friend Sub Add(ByVal aCommand As CCommand)
            m_Commands.Add(aCommand)
        End Sub

    End Class

End Namespace
