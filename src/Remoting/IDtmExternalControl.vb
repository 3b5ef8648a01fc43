Imports MIDETRA.DTM.GUI.Interface.Remoting

Namespace Remoting

    ''' <summary>
    ''' External control of a parameter or group, as handed to a GUI: it gives access to the
    ''' item's function dependency.
    ''' </summary>
    Public Interface IDtmExternalControl
        Inherits IGUIExternalControl

        ReadOnly Property FunctionDepend() As MIDETRA.DTM.Model.PrivateFunctions.IFunctionDepend

    End Interface

End Namespace
