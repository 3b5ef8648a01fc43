''' <summary>
''' GUI identification data.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Friend Class CGUIIdentificationData
    Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIIdentificationData

#Region "Members"
    'MIDETRA.DTM.GUI.Interface.Remoting.IGUIIdentificationData
    Private m_strLinesText As String() = Nothing
    'MIDETRA.DTM.GUI.Interface.Remoting.IGUIIdentificationData
    Private m_strCompanyImagePath As String = String.Empty
    'MIDETRA.DTM.GUI.Interface.Remoting.IGUIIdentificationData
    Private m_strDeviceImagePath As String = String.Empty
    'MIDETRA.DTM.GUI.Interface.Remoting.IGUIIdentificationData
    Private m_strCompanyImageUrlPath As String = String.Empty
    'MIDETRA.DTM.GUI.Interface.Remoting.IGUIIdentificationData
    Private m_strDeviceImageUrlPath As String = String.Empty
#End Region


#Region "Construction and Destruction"
    ''' <summary>
    ''' Constructor.
    ''' </summary>
    Public Sub New(ByVal astrLine1Text As String, ByVal astrLine2Text As String, ByVal astrLine3Text As String, _
        ByVal astrCompanyImagePath As String, _
        ByVal astrDeviceImagePath As String, _
        ByVal astrCompanyImageUrlPath As String, ByVal astrDeviceImageUrlPath As String)
        ' The three line arguments are packed into a fixed three-element array in argument order,
        ' so Line1Text, Line2Text and Line3Text read indexes 0, 1 and 2; Nothing values are stored
        ' as given and returned unchanged.
        m_strLinesText = New String() {astrLine1Text, astrLine2Text, astrLine3Text}
        ' File paths and URL paths are held separately for the company and the device image; none
        ' are checked or normalised here, so empty or Nothing values pass straight through.
        m_strCompanyImagePath = astrCompanyImagePath
        m_strDeviceImagePath = astrDeviceImagePath
        m_strCompanyImageUrlPath = astrCompanyImageUrlPath
        m_strDeviceImageUrlPath = astrDeviceImageUrlPath
    End Sub
#End Region

#Region "Properties"
    'MIDETRA.DTM.GUI.Interface.Remoting.IGUIIdentificationData
    Public ReadOnly Property Line1Text() As String Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIIdentificationData.Line1Text
        Get
            ' Index 0 holds astrLine1Text; the array is only built in the constructor with three
            ' slots, so these indexes stay in range.
            Return m_strLinesText(0)
        End Get
    End Property

    'MIDETRA.DTM.GUI.Interface.Remoting.IGUIIdentificationData
    Public ReadOnly Property Line2Text() As String Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIIdentificationData.Line2Text
        Get
            ' Index 1 holds astrLine2Text.
            Return m_strLinesText(1)
        End Get
    End Property

    'MIDETRA.DTM.GUI.Interface.Remoting.IGUIIdentificationData
    Public ReadOnly Property Line3Text() As String Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIIdentificationData.Line3Text
        Get
            ' Index 2 holds astrLine3Text, the last slot of the array.
            Return m_strLinesText(2)
        End Get
    End Property

    'MIDETRA.DTM.GUI.Interface.Remoting.IGUIIdentificationData
    Public ReadOnly Property CompanyImagePath() As String Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIIdentificationData.CompanyImagePath
        Get
            ' Returns the fifth constructor argument, kept apart from CompanyImageUrlPath.
            Return m_strCompanyImagePath
        End Get
    End Property

    'MIDETRA.DTM.GUI.Interface.Remoting.IGUIIdentificationData
    Public ReadOnly Property DeviceImagePath() As String Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIIdentificationData.DeviceImagePath
        Get
            ' Returns the sixth constructor argument unchanged.
            Return m_strDeviceImagePath
        End Get
    End Property

    'MIDETRA.DTM.GUI.Interface.Remoting.IGUIIdentificationData
    Public ReadOnly Property CompanyImageUrlPath() As String Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIIdentificationData.CompanyImageUrlPath
        Get
            ' Returns the seventh constructor argument; it is never derived from CompanyImagePath.
            Return m_strCompanyImageUrlPath
        End Get
    End Property

    'MIDETRA.DTM.GUI.Interface.Remoting.IGUIIdentificationData
    Public ReadOnly Property DeviceImageUrlPath() As String Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIIdentificationData.DeviceImageUrlPath
        Get
            ' Returns the last constructor argument, kept apart from DeviceImagePath.
            Return m_strDeviceImageUrlPath
        End Get
    End Property
#End Region

End Class
