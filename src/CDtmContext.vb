Imports MIDETRA.DTM.FDT.Runtime

''' <summary>
''' Context for the business layer
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class CDtmContext
  Inherits CRTContext
End Class
