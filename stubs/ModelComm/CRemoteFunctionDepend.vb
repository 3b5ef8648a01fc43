' Stand-in for the outside assembly MIDETRA.DTM.Model.PrivateFunctions: the remoting stub that hands a function dependency to a GUI.
Namespace MIDETRA.DTM.Model.PrivateFunctions.Remoting.Business

    Public Class CRemoteFunctionDepend
        Inherits MIDETRA.DTM.Remoting.CRemoteStub
        Implements MIDETRA.DTM.Model.PrivateFunctions.IFunctionDepend

        Private m_FunctionDepend As MIDETRA.DTM.Model.PrivateFunctions.IFunctionDepend

        Public Sub New(ByVal aFunctionDepend As MIDETRA.DTM.Model.PrivateFunctions.IFunctionDepend)
            m_FunctionDepend = aFunctionDepend
        End Sub

        Public Overrides ReadOnly Property DispatchInterface() As Object
            Get
                Return m_FunctionDepend
            End Get
        End Property

        Public ReadOnly Property FunctionName() As String Implements MIDETRA.DTM.Model.PrivateFunctions.IFunctionDepend.FunctionName
            Get
                Return m_FunctionDepend.FunctionName
            End Get
        End Property

    End Class

End Namespace
