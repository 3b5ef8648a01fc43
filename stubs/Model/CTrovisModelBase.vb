' Stand-in for the outside assembly MIDETRA.DTM.Model.DataServer: the model base read from the device description, and its database.
Namespace MIDETRA.DTM.Model.DataServer

    ''' <summary>
    ''' Device version, manufacturer and device type the model base is built for.
    ''' </summary>
    Public Class CVersionDesc

        Private m_DeviceVersion As String
        Private m_ManufacturerId As String
        Private m_DeviceTypeId As String
        Private m_SubDeviceType As String

        Public Sub New(ByVal astrDeviceVersion As String, ByVal astrManufacturerId As String, ByVal astrDeviceTypeId As String, ByVal astrSubDeviceType As String)
            MyBase.New()
            m_DeviceVersion = astrDeviceVersion
            m_ManufacturerId = astrManufacturerId
            m_DeviceTypeId = astrDeviceTypeId
            m_SubDeviceType = astrSubDeviceType
        End Sub
    End Class

    ''' <summary>
    ''' A model base: the opened device description.
    ''' </summary>
    Public Class CModelBase
        Inherits Global.ICS.Libraries.ProcessModel.CProcessModelBase

        Public Sub New()
            MyBase.New()
        End Sub

        Public ReadOnly Property IsOpen() As Boolean
            Get
                Throw New NotImplementedException()
            End Get
        End Property

        Public ReadOnly Property ModelDatabase() As CTrovisModelDatabase
            Get
                Throw New NotImplementedException()
            End Get
        End Property
    End Class

    ''' <summary>
    ''' The model base of a device description file (DTMDataModel.xml) for one device version and
    ''' language.
    ''' </summary>
    Public Class CTrovisModelBase
        Inherits CModelBase

        ''' <summary>
        ''' The database creators a protocol plug-in adds to the model base.
        ''' </summary>
        Public Class TCreators
        End Class

        Public Sub New(ByVal astrRootPath As String, ByVal astrRelDataModelPath As String, ByVal aVersion As CVersionDesc, ByVal anLCID As Integer, ByVal aEventLog As Global.ICS.Libraries.EventLog.IEventLog, ByVal aCreators As TCreators)
            MyBase.New()
            Throw New NotImplementedException()
        End Sub
    End Class

    ''' <summary>
    ''' The database of a model base: its tables and dictionaries.
    ''' </summary>
    Public Class CTrovisModelDatabase

        Public ReadOnly Property Database() As Global.MIDETRA.DTM.Model.DataModel.IDatabaseProvider
            Get
                Throw New NotImplementedException()
            End Get
        End Property

        Public Function GetCommonTable(ByVal astrTableName As String) As Global.MIDETRA.DTM.Model.DataModel.CTrovisTable
            Throw New NotImplementedException()
        End Function

        Public Function CreateSpecificDictionary(ByVal astrThreeLetterISO As String) As Global.ICS.Libraries.Core.CLanguageTable
            Throw New NotImplementedException()
        End Function
    End Class

End Namespace
