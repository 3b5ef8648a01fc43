' Exposes an IDtmExternalControl through the stub layer: each interface member forwards to the
' wrapped instance. The creator table pairs the IFunctionDepend type with a factory that wraps the
' control's FunctionDepend in a CRemoteFunctionDepend.
Imports MIDETRA.DTM.Remoting

Namespace Remoting
    <System.Runtime.InteropServices.ComVisible(False)> _
    Public Class CRemoteExternalControl : Inherits CRemoteStub
        Implements IDtmExternalControl
        Private m_CreatorTable() As CRemoteStub.TItem
        Private m_ExternalControl As IDtmExternalControl
        Public Sub New(ByVal aExternalControl As IDtmExternalControl)
            ' The factory reads m_ExternalControl only when it is invoked, so building the table
            ' before the field is assigned is harmless; each call wraps whatever FunctionDepend
            ' returns at that moment.
            m_CreatorTable = New CRemoteStub.TItem() {New CRemoteStub.TItem(GetType(MIDETRA.DTM.Model.PrivateFunctions.IFunctionDepend), AddressOf CreateFunctionDepend) _
                                                     }
            m_ExternalControl = aExternalControl
        End Sub
        Private Function CreateFunctionDepend(ByVal astrArgs() As String) As CRemoteStub
            Return New MIDETRA.DTM.Model.PrivateFunctions.Remoting.Business.CRemoteFunctionDepend(m_ExternalControl.FunctionDepend)
        End Function
        Protected Overrides ReadOnly Property CreatorTable() As CRemoteStub.TItem()
            Get
                Return m_CreatorTable
            End Get
        End Property
        Public Overrides ReadOnly Property DispatchInterface() As Object
            Get
                Return m_ExternalControl
            End Get
        End Property
        Public ReadOnly Property FunctionDepend() As MIDETRA.DTM.Model.PrivateFunctions.IFunctionDepend Implements IDtmExternalControl.FunctionDepend
            Get
                Return m_ExternalControl.FunctionDepend
            End Get
        End Property
    End Class
End Namespace
