' The example's user interface control: the type the function manager hands the frame for a function with a GUI.
Imports Jigfdt.Fdt100

''' <summary>
''' The example DTM's user interface.
''' </summary>
Public Class CExampleControl
    Implements IDtmActiveXControl
End Class
