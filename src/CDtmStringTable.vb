''' <summary>
''' Indices of the string arrays that the DTM hands out in its tables.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Friend NotInheritable Class CDtmStringTable

    ''' <summary>
    ''' Entry of a help menu item: its label and its file or URL.
    ''' </summary>
    Public Enum eHelpFileEntry
        Label = 0
        File_Url = 1
    End Enum

End Class
