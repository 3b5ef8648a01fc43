' Stand-in for the outside assembly MIDETRA.DTM.Model.CommunicationModel: the status of an executed command.
Namespace MIDETRA.DTM.Model.CommunicationModel

    Public Class CCommandStatus

        Private ReadOnly m_nCode As Integer
        Private ReadOnly m_strText As String

        Public Sub New(ByVal anCode As Integer, ByVal astrText As String)
            m_nCode = anCode
            m_strText = astrText
        End Sub

        ''' <summary>The communication status code this status was made with; 0 means no error.</summary>
        Public ReadOnly Property CommunicationStatus() As Integer
            Get
                Return m_nCode
            End Get
        End Property

        Public ReadOnly Property Text() As String
            Get
                Return m_strText
            End Get
        End Property

        ''' <summary>
        ''' True for status 0: the device answered with the command's response data.
        ''' </summary>
        Public ReadOnly Property HasResponseData() As Boolean
            Get
                Return m_nCode = 0
            End Get
        End Property

    End Class

End Namespace
