' Presents a runtime DTM data state to the GUI layer, turning data-set and lock information into
' GUI enumerations and deciding whether lock and unlock requests reach the runtime. An instance
' built from a runtime context reads and writes that context's data-state object directly. An
' instance copied from another one holds no data-state object. Instead it keeps its own snapshot
' of the data-set and persist states and shares the two loaded flags with the original through the
' same CVariantValue objects. The data-source state combines those two flags with the foreign-lock
' flag. Lock and unlock on a copy look up the cached function info for the client function id and
' skip runtime locking for observer or non-online functions.
Imports System

Imports MIDETRA.DTM.Global.Tracing
Imports MIDETRA.DTM.FDT.Runtime
Imports ICS.Libraries.Core

#Region " Used for ChangeVerification "

''' <summary>
''' Data state information object of the DTM data model for the GUI layer
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> Public Class CDtmDataState : Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIDataState

#Region " Construction "

    ''' <summary>
    ''' The context may have no data-state object; then the snapshot fields keep their zero defaults
    ''' and IsForeignLocked reports False.
    ''' </summary>
    Public Sub New(ByVal aRTContext As CRTContext)
        m_RTContext = aRTContext
        m_DataState = aRTContext.DtmDataState
        If Not m_DataState Is Nothing Then
            m_DataSetState = m_DataState.DataSetState
            m_DataPersistState = m_DataState.DataPersistState
        End If
        ' Create the SharedVariables
        m_LoadedfromDevice = New CVariantValue(System.TypeCode.Boolean)
        ' These new flag objects are the ones later copies share, so a loaded flag set on any of
        ' them is seen by all.
        m_InstanceDataSetLoaded = New CVariantValue(System.TypeCode.Boolean)
    End Sub

    ''' <summary>
    ''' m_DataState is left Nothing so that changes to a copy's data-set and persist states stay in
    ''' its own fields and raise no DataSetChanged. The starting values are read through the
    ''' original's properties, so they come from its runtime object when it has one.
    ''' </summary>
    Public Sub New(ByVal aOriginalState As CDtmDataState)
        m_RTContext = aOriginalState.m_RTContext
        m_DataState = Nothing
        m_DataSetState = aOriginalState.DataSetState
        m_DataPersistState = aOriginalState.DataPersistState
        ' Connect the SharedVariables
        m_LoadedfromDevice = aOriginalState.m_LoadedfromDevice
        m_InstanceDataSetLoaded = aOriginalState.m_InstanceDataSetLoaded
    End Sub

#End Region

#Region " Private member declarations "

    Private m_RTContext As CRTContext

    Private m_DataState As CRTDtmDataState
    ''' <summary>
    ''' Zero defaults apply whenever there is no runtime data-state object to read from.
    ''' </summary>
    Private m_DataSetState As CRTDtmDataState.RTDtmDataSetState = 0
    Private m_DataPersistState As IRTPersist.RTDataPersistState = 0

    Private m_LoadedfromDevice As CVariantValue = Nothing
    Private m_InstanceDataSetLoaded As CVariantValue = Nothing

#End Region

#Region " Private support functions "

    ''' <summary>
    ''' Five runtime states map one to one. Any other value, including the zero default, falls to
    ''' Case Else and is reported as UploadFromDeviceWaiting.
    ''' </summary>
    Private Shared Function FDTDataStateToGUIInstanceDataSetState( _
                ByVal aDataState As CRTDtmDataState.RTDtmDataSetState _
                ) As Global.MIDETRA.DTM.GUI.Interface.Remoting.InstanceDataSetStates

        Select Case aDataState
            Case CRTDtmDataState.RTDtmDataSetState.ChangeVerificationWaiting
                Return GUI.Interface.Remoting.InstanceDataSetStates.ChangeVerificationWaiting
            Case CRTDtmDataState.RTDtmDataSetState.DataChangedSinceDownload
                Return GUI.Interface.Remoting.InstanceDataSetStates.DataChangedSinceDownload
            Case CRTDtmDataState.RTDtmDataSetState.DataRejectedWaiting
                Return GUI.Interface.Remoting.InstanceDataSetStates.DataRejectedWaiting
            Case CRTDtmDataState.RTDtmDataSetState.DataVerifiedWaiting
                Return GUI.Interface.Remoting.InstanceDataSetStates.DataVerifiedWaiting
            Case CRTDtmDataState.RTDtmDataSetState.UploadFromDeviceWaiting
                Return GUI.Interface.Remoting.InstanceDataSetStates.UploadFromDeviceWaiting
            Case Else
                Return GUI.Interface.Remoting.InstanceDataSetStates.UploadFromDeviceWaiting
        End Select

    End Function


    ''' <summary>
    ''' Example: instance data set loaded, not loaded from device, foreign locked gives
    ''' ExtParamsWithoutDeviceDataForeignLocked. When only the device data is loaded, the lock flag
    ''' is not checked and the result is always NoExtParamsWithDeviceData.
    ''' </summary>
    Private Shared Function FDTToGUIDataSourceState(ByVal abLoadedfromDevice As Boolean, _
                                                    ByVal abInstanceDataSetLoaded As Boolean, _
                                                    ByVal abIsForeignLocked As Boolean) As Global.MIDETRA.DTM.GUI.Interface.Remoting.DataSourceStates
        If abInstanceDataSetLoaded And abLoadedfromDevice Then
            If abIsForeignLocked Then
                Return GUI.Interface.Remoting.DataSourceStates.ExtParamsWithDeviceDataForeignLocked
            Else
                Return GUI.Interface.Remoting.DataSourceStates.ExtParamsWithDeviceData
            End If
        ElseIf abInstanceDataSetLoaded Then
            If abIsForeignLocked Then
                Return GUI.Interface.Remoting.DataSourceStates.ExtParamsWithoutDeviceDataForeignLocked
            Else
                Return GUI.Interface.Remoting.DataSourceStates.ExtParamsWithoutDeviceData
            End If
        ElseIf abLoadedfromDevice Then
            Return GUI.Interface.Remoting.DataSourceStates.NoExtParamsWithDeviceData
        Else
            If abIsForeignLocked Then
                Return GUI.Interface.Remoting.DataSourceStates.NoExtParamsWithoutDeviceDataForeignLocked
            Else
                Return GUI.Interface.Remoting.DataSourceStates.NoExtParamsWithoutDeviceData
            End If
        End If
    End Function

#End Region

#Region " Shared property access "

    ''' <summary>
    ''' Has the data of the device been loaded (uploaded)?
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property LoadedfromDevice() As Boolean
        Get
            Dim bValue As Boolean
            ' Reads through the shared variant, so a value set on the original or on any copy is
            ' returned here.
            m_LoadedfromDevice.GetValue(bValue)
            Return bValue
        End Get
        Set(ByVal value As Boolean)
            m_LoadedfromDevice.SetValue(value)
        End Set
    End Property

    ''' <summary>
    ''' Has the data been loaded in the instance data set?
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property InstanceDataSetLoaded() As Boolean
        Get
            Dim bValue As Boolean
            m_InstanceDataSetLoaded.GetValue(bValue)
            Return bValue
        End Get
        Set(ByVal value As Boolean)
            m_InstanceDataSetLoaded.SetValue(value)
        End Set
    End Property

#End Region

#Region " Event to be implemented "

    ''' <summary>
    ''' Raised only by the DataSetState setter, only on an instance that holds a runtime data-state
    ''' object, and only when the value actually changes.
    ''' </summary>
    Public Event DataSetChanged As EventHandler

#End Region

#Region " IGUIDataState Members "

#Region " Properties "

    ''' <summary>
    ''' access to the 4 possible combinations of download/upload states
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property DataSourceState() _
        As GUI.Interface.Remoting.DataSourceStates _
        Implements GUI.Interface.Remoting.IGUIDataState.DataSourceState

        Get
            ' On a copy, IsForeignLocked is always False, so only the two loaded flags decide the
            ' result.
            Return FDTToGUIDataSourceState(LoadedfromDevice, InstanceDataSetLoaded, IsForeignLocked)
        End Get
    End Property

    ''' <summary>
    ''' access to the DataSet states
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property InstanceDataSetState() _
        As GUI.Interface.Remoting.InstanceDataSetStates _
        Implements GUI.Interface.Remoting.IGUIDataState.InstanceDataSetState

        Get
            ' Read through DataSetState, so a copy reports its own state.
            Return FDTDataStateToGUIInstanceDataSetState(DataSetState)
        End Get
    End Property

    ''' <summary>
    ''' are the data of this device exclusively locked by another application
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property IsForeignLocked() As Boolean _
        Implements GUI.Interface.Remoting.IGUIDataState.IsForeignLocked

        Get
            ' AndAlso keeps the runtime object from being touched when it is Nothing.
            Return (Not m_DataState Is Nothing AndAlso _
                    m_DataState.IsForeignLocked)
        End Get
    End Property

#End Region

#End Region

#Region " Temporary properties not in the interface "

    Public Property DataSetState() As CRTDtmDataState.RTDtmDataSetState
        Get
            If Not m_DataState Is Nothing Then
                Return m_DataState.DataSetState
            Else
                Return m_DataSetState
            End If
        End Get
        Set(ByVal Value As CRTDtmDataState.RTDtmDataSetState)
            ' Example: setting the value the runtime already holds neither writes it nor raises
            ' DataSetChanged, while without a runtime object the value is stored locally with no
            ' event.
            If Not (m_DataState Is Nothing) Then
                If (m_DataState.DataSetState <> Value) Then
                    m_DataState.DataSetState = Value
                    RaiseEvent DataSetChanged(Me, New EventArgs)
                End If
            Else
                m_DataSetState = Value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Same routing as DataSetState, but no event is raised in either branch.
    ''' </summary>
    Public Property DataPersistState() As IRTPersist.RTDataPersistState
        Get
            If Not m_DataState Is Nothing Then
                Return m_DataState.DataPersistState
            Else
                Return m_DataPersistState
            End If
        End Get
        Set(ByVal Value As IRTPersist.RTDataPersistState)
            If Not m_DataState Is Nothing Then
                m_DataState.DataPersistState = Value
            Else
                m_DataPersistState = Value
            End If
        End Set
    End Property

#End Region

#Region " Locking "

    ''' <summary>
    ''' Try to lock the data (in batch mode)
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function LockData(ByVal aClientFunctionId As String) As Boolean Implements GUI.Interface.Remoting.IGUIDataState.LockData
        ' With a runtime data-state object the client function id is ignored and the lock goes
        ' straight to that object.
        If Not m_DataState Is Nothing Then
            Return m_DataState.LockData
        Else
            ' A non-empty id goes through CInt, so a non-numeric id throws. Example: an id whose
            ' cached function is an observer, or is not online, returns True without locking. An
            ' unknown id or an online non-observer function falls through to the runtime lock.
            If aClientFunctionId <> "" Then
                Dim oFunctionInfo As MIDETRA.DTM.FDT.Runtime.CRTDtmFunctions.CRTFunctionInfo = _
                         m_RTContext.FunctionMan.DtmFunctions.GetCachedFunctionInfo(CInt(aClientFunctionId))
                If Not (oFunctionInfo Is Nothing) Then
                    ' non-foreign external parameters: no locking in online mode
                    ' Online parameters: online: downloading the project
                    If (CRTFunctionCall.IsObserverApplicationId(oFunctionInfo.ApplicationId) OrElse _
                        (Not CRTFunctionCall.IsOnlineApplicationId(oFunctionInfo.ApplicationId))) Then
                        Return True
                    End If
                End If
            End If
            ' Locks through the context's current data-state object, read at call time, even
            ' though this instance holds none.
            Return m_RTContext.DtmDataState.LockData
        End If
    End Function

    ''' <summary>
    ''' Try to unlock the data (in batch mode)
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function UnlockData(ByVal aClientFunctionId As String) As Boolean Implements GUI.Interface.Remoting.IGUIDataState.UnlockData
        ' With a runtime data-state object the client function id is ignored here as well.
        If Not m_DataState Is Nothing Then
            Return m_DataState.UnlockData
        Else
            If aClientFunctionId <> "" Then
                Dim oFunctionInfo As MIDETRA.DTM.FDT.Runtime.CRTDtmFunctions.CRTFunctionInfo = _
                         m_RTContext.FunctionMan.DtmFunctions.GetCachedFunctionInfo(CInt(aClientFunctionId))
                If Not (oFunctionInfo Is Nothing) Then
                    ' The RuntimeSet was downloaded or execution of FOREIGN functions. The self parameter set is there
                    ' the observer must not unlock. The observer will only unlock after execution of online functions
                    If (CRTFunctionCall.IsObserverApplicationId(oFunctionInfo.ApplicationId) OrElse _
                        (Not CRTFunctionCall.IsOnlineApplicationId(oFunctionInfo.ApplicationId))) Then
                        Return True
                    End If
                End If
            End If
            ' Unlocks through the context's current data-state object, matching where LockData
            ' took the lock.
            Return m_RTContext.DtmDataState.UnlockData
        End If
    End Function

#End Region

End Class

#End Region
