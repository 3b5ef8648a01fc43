' Exposes a function-dependency object through IDtmExternalControl; the protected parameterless
' constructor leaves it unset, so FunctionDepend can return Nothing.
Imports MIDETRA.DTM.Model.PrivateFunctions
Imports MIDETRA.DTM.DeviceDTM.Business.Remoting
Imports MIDETRA.DTM.Model.DataModel

<System.Runtime.InteropServices.ComVisible(False)> Friend Class CDtmExternalControl
    Implements IDtmExternalControl

    Private m_FunctionDepend As CFunctionDepend = Nothing

    Protected Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal aFunctionDepend As CFunctionDepend)
        MyBase.New()
        m_FunctionDepend = aFunctionDepend
    End Sub

    Public ReadOnly Property FunctionDepend() As IFunctionDepend _
        Implements IDtmExternalControl.FunctionDepend
        Get
            Return m_FunctionDepend
        End Get
    End Property

End Class
