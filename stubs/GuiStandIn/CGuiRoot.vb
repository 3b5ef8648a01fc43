' Stand-in for a DTM GUI (its part at the remoting root): the about dialog, the original data server and the data server of its function.
Imports MIDETRA.DTM.GUI.Interface.Remoting

Namespace GuiStandIn

    Partial Public Class CGui

        ''' <summary>
        ''' The DTM's remoting root, as Connect got it.
        ''' </summary>
        Private m_Root As Object

        ''' <summary>
        ''' Asks the root for the DTM's about dialog.
        ''' </summary>
        Public Sub AboutDialog()
            m_Root.AboutDialog()
        End Sub

        ''' <summary>
        ''' The data server itself, as the root gives it.
        ''' </summary>
        Public ReadOnly Property OriginalDataServer() As IGUIDataServer
            Get
                Return CType(m_Root.OriginalDataServer, IGUIDataServer)
            End Get
        End Property

        ''' <summary>
        ''' The data server stub that the GUI of the function works with (a sub-server's for an
        ''' online function).
        ''' </summary>
        Public Function FunctionDataServer(ByVal astrFunction As String) As IGUIDataServer
            Return CType(m_DataServer.CreateStub(GetType(IGUIDataServer), astrFunction), IGUIDataServer)
        End Function

    End Class

End Namespace
