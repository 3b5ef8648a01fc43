' Stand-in for the outside assembly MIDETRA.DTM.FDT.Runtime: persistence of the instance data set and its data state.
Namespace MIDETRA.DTM.FDT.Runtime

    ''' <summary>
    ''' An object that is saved with the instance data set (registered with
    ''' CRTDtmDataState.RegisterPersistObject).
    ''' </summary>
    Public Interface IRTPersist

        ''' <summary>
        ''' Persistence state of the instance data set. Names that mean the same share one value.
        ''' </summary>
        Enum RTDataPersistState
            Persistent
            Modified
            NotSaved
            Dirty
            IsDirty = Dirty
        End Enum

        Sub InitNew(ByVal aDtmInit As CRTDtmInit)
        Sub ReadFromPropBag(ByVal aPropBag As CRTPropertyBag)
        Sub WriteToPropBag(ByVal aPropBag As CRTPropertyBag)

    End Interface

    ''' <summary>
    ''' Named values of the instance data set.
    ''' </summary>
    Public Class CRTPropertyBag

        Private ReadOnly m_Properties As IDictionary

        Public Sub New()
            Me.New(New Hashtable())
        End Sub

        ''' <summary>
        ''' The values are kept in the frame's bag.
        ''' </summary>
        Friend Sub New(ByVal aProperties As IDictionary)
            m_Properties = aProperties
        End Sub

        ''' <summary>
        ''' The stored value, or aDefaultValue when the key is missing.
        ''' </summary>
        Public Function ReadProperty(ByVal aKey As String, ByVal aDefaultValue As Object) As Object
            If m_Properties.Contains(aKey) Then Return m_Properties(aKey)
            Return aDefaultValue
        End Function

        Public Sub WriteProperty(ByVal aKey As String, ByVal aValue As Object, Optional ByVal aDefaultValue As Object = Nothing)
            m_Properties(aKey) = aValue
        End Sub

        Public Function Contains(ByVal aKey As String) As Boolean
            Return m_Properties.Contains(aKey)
        End Function

    End Class

    ''' <summary>
    ''' State of the instance data set: data set state, persistence state, locking, and the
    ''' objects saved with it.
    ''' </summary>
    Public Class CRTDtmDataState

        Public Enum RTDtmDataSetState
            Online
            Ready
            FloatingCheck
            Valid
            PartialValid
            PartialInvalid
            ChangeVerificationWaiting
            DataChangedSinceDownload
            DataRejectedWaiting
            DataVerifiedWaiting
            UploadFromDeviceWaiting
        End Enum

        Private ReadOnly m_PersistObjects As New System.Collections.Generic.List(Of IRTPersist)()
        Private ReadOnly m_RtContext As CRTContext

        Friend Sub New(ByVal aRtContext As CRTContext)
            m_RtContext = aRtContext
        End Sub

        ''' <summary>
        ''' The frame's container, which keeps the locks of the data sets; Nothing before Environment.
        ''' </summary>
        Private ReadOnly Property Frame As Jigfdt.Fdt100.IFdtContainer
            Get
                If m_RtContext.FDTContainer Is Nothing Then Return Nothing
                Return m_RtContext.FDTContainer.FdtContainer
            End Get
        End Property

        Public Property DataSetState As RTDtmDataSetState
        Public Property DataPersistState As IRTPersist.RTDataPersistState
        Public Property TransientAfterDataSetStateChanged As Boolean

        ''' <summary>
        ''' Another instance (of another frame client) holds the frame's lock of this data set.
        ''' </summary>
        Public ReadOnly Property IsForeignLocked As Boolean
            Get
                If Frame Is Nothing Then Return False
                Dim lOwner As Object = Frame.DataSetLockOwner(m_RtContext.SystemTag)
                Return lOwner IsNot Nothing AndAlso lOwner IsNot Me
            End Get
        End Property

        Public ReadOnly Property HaveLocked As Boolean
            Get
                Return Frame IsNot Nothing AndAlso Frame.DataSetLockOwner(m_RtContext.SystemTag) Is Me
            End Get
        End Property

        ''' <summary>
        ''' Takes the frame's lock of the data set; False while another holds it or without a frame.
        ''' </summary>
        Public Function LockData() As Boolean
            Return Frame IsNot Nothing AndAlso Frame.LockDataSet(m_RtContext.SystemTag, Me)
        End Function

        Public Function UnlockData() As Boolean
            Return Frame IsNot Nothing AndAlso Frame.UnlockDataSet(m_RtContext.SystemTag, Me)
        End Function

        ''' <summary>
        ''' The callers pass the object, its type's full name, and Nothing for the last two arguments.
        ''' </summary>
        Public Sub RegisterPersistObject(ByVal aObject As IRTPersist, ByVal aName As String, ByVal aArgument3 As Object, ByVal aArgument4 As Object)
            m_PersistObjects.Add(aObject)
        End Sub

        Public Sub UnregisterPersistObject(ByVal aObject As IRTPersist)
            m_PersistObjects.Remove(aObject)
        End Sub

        ''' <summary>
        ''' A new data set: InitNew on every registered object, in the order they were registered.
        ''' </summary>
        Friend Sub InitNew(ByVal aDtmInit As CRTDtmInit)
            For Each persistObject As IRTPersist In m_PersistObjects.ToArray()
                persistObject.InitNew(aDtmInit)
            Next
        End Sub

        ''' <summary>
        ''' Load and Save: the persistence manager's properties, then every registered object reads or writes the bag, in the order they were registered.
        ''' </summary>
        Friend Sub ReadFromPropBag(ByVal aPropBag As CRTPropertyBag)
            m_RtContext.PersistMan.ReadFromPropBag(aPropBag)
            For Each persistObject As IRTPersist In m_PersistObjects.ToArray()
                persistObject.ReadFromPropBag(aPropBag)
            Next
        End Sub

        Friend Sub WriteToPropBag(ByVal aPropBag As CRTPropertyBag)
            m_RtContext.PersistMan.WriteToPropBag(aPropBag)
            For Each persistObject As IRTPersist In m_PersistObjects.ToArray()
                persistObject.WriteToPropBag(aPropBag)
            Next
        End Sub

    End Class

    ''' <summary>
    ''' Loads and saves the DTM parameters from and to a file (the functions LoadDataFromFile and SaveDataToFile).
    ''' </summary>
    Public Class CRTDtmParamPersist

        ''' <summary>
        ''' Reads the data set from the file into every persist object; False when there is no such file.
        ''' </summary>
        Public Shared Function LoadDataFromFile(ByVal aRtContext As CRTContext, ByVal aFileName As String, ByVal aAskUser As Boolean) As Boolean
            Dim lstrFile As String = DataFile(aRtContext, aFileName)
            If Not System.IO.File.Exists(lstrFile) Then Return False
            Using lStream As System.IO.Stream = System.IO.File.OpenRead(lstrFile)
                aRtContext.DtmDataState.ReadFromPropBag(New CRTPropertyBag(CType(New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter().Deserialize(lStream), IDictionary)))
            End Using
            Return True
        End Function

        ''' <summary>
        ''' Writes the data set of every persist object to the file.
        ''' </summary>
        Public Shared Function SaveDataToFile(ByVal aRtContext As CRTContext, ByVal aFileName As String, ByVal aAskUser As Boolean) As Boolean
            Dim lProperties As New Hashtable()
            aRtContext.DtmDataState.WriteToPropBag(New CRTPropertyBag(lProperties))
            Using lStream As System.IO.Stream = System.IO.File.Create(DataFile(aRtContext, aFileName))
                Call New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter().Serialize(lStream, lProperties)
            End Using
            Return True
        End Function

        ''' <summary>
        ''' The file named, or (the user naming none) the system tag's file in the user data folder.
        ''' </summary>
        Private Shared Function DataFile(ByVal aRtContext As CRTContext, ByVal aFileName As String) As String
            If aFileName <> String.Empty Then Return aFileName
            Return System.IO.Path.Combine(aRtContext.XmlHelpers.AppDataPath, aRtContext.SystemTag & ".dtmdata")
        End Function

    End Class

End Namespace
