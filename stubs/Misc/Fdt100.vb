' Stand-in for the outside assembly Jigfdt.Fdt100: the FDT 1.x frame and DTM interfaces that the code uses.
Namespace Jigfdt.Fdt100

    ''' <summary>
    ''' The frame application's container interface, handed to the DTM with its environment.
    ''' </summary>
    Public Interface IFdtContainer
    End Interface

    ''' <summary>
    ''' The parent's communication channel handed to the DTM when communication is set.
    ''' </summary>
    Public Interface IFdtCommunication
        ''' <summary>
        ''' The protocols the channel supports, as XML.
        ''' </summary>
        Function GetSupportedProtocols() As String
    End Interface

    ''' <summary>
    ''' Implemented by the DTM's user interface controls.
    ''' </summary>
    Public Interface IDtmActiveXControl
    End Interface

End Namespace
