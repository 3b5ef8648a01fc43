Imports MIDETRA.DTM.Remoting
Imports MIDETRA.DTM.GUI.Interface.Remoting
Imports MIDETRA.DTM.Model.DataBinding

Namespace Remoting
    ''' <summary>
    ''' Stub for one device parameter. Every member forwards to the wrapped parameter. The creator
    ''' table only adds a way to wrap its external control.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)> _
   Public Class CRemoteParameter : Inherits CRemoteStub
        Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIParameter
        ''' <summary>
        ''' Each TItem pairs an interface type with a factory delegate. The array is built once in
        ''' the constructor and reaches the base class through the CreatorTable override, so its
        ''' entries decide which child stubs this stub can produce.
        ''' </summary>
        Private m_CreatorTable() As CRemoteStub.TItem
        ''' <summary>
        ''' Every IGUIParameter member here and DispatchInterface go through this field. It is
        ''' assigned only in the constructor, so if Nothing was passed in, each forwarding member
        ''' fails with NullReferenceException when called.
        ''' </summary>
        Private m_Parameter As MIDETRA.DTM.GUI.Interface.Remoting.IGUIParameter
        ''' <summary>
        ''' aParameter is stored without any check. The table and the wrapped parameter are both
        ''' fixed here and stay the same for the life of the stub.
        ''' </summary>
        Public Sub New(ByVal aParameter As MIDETRA.DTM.GUI.Interface.Remoting.IGUIParameter)
            ' There is one entry: a request for IDtmExternalControl is served by
            ' CreateExternalControl. No other child type is offered.
            m_CreatorTable = New CRemoteStub.TItem() {New CRemoteStub.TItem(GetType(IDtmExternalControl), AddressOf CreateExternalControl) _
                                                     }
            ' The parameter is stored after the table is built. That order is harmless because the
            ' AddressOf delegate is bound to this instance and reads m_Parameter only when
            ' invoked, not when the table is created.
            m_Parameter = aParameter
        End Sub
        ''' <summary>
        ''' The arguments are ignored, and every call builds a new CRemoteExternalControl.
        ''' </summary>
        Private Function CreateExternalControl(ByVal astrArgs() As String) As CRemoteStub
            ' GetExternalControl is declared as IGUIExternalControl. CType throws
            ' InvalidCastException if the returned object does not also implement
            ' IDtmExternalControl, and Nothing passes through as Nothing.
            Dim lExternalControl As IDtmExternalControl = CType(m_Parameter.GetExternalControl, IDtmExternalControl)
            ' A second request yields a second wrapper, even when the wrapped parameter hands back
            ' the same control both times. When the cast produced Nothing, Nothing is what the
            ' CRemoteExternalControl constructor receives.
            Return New CRemoteExternalControl(lExternalControl)
        End Function
        ''' <summary>
        ''' The base class gets the array built in the constructor. The same instance comes back on
        ''' every read, with no copy, so anything that changes its elements changes what this stub
        ''' offers.
        ''' </summary>
        Protected Overrides ReadOnly Property CreatorTable() As CRemoteStub.TItem()
            Get
                Return m_CreatorTable
            End Get
        End Property
        ''' <summary>
        ''' Resolves aInterface through CRemoteObject.GetSourceInterface for the IGUIParameter type.
        ''' The CType throws InvalidCastException if the object found does not implement
        ''' IGUIParameter.
        ''' </summary>
        Public Shared Function GetProxyInterface(ByVal aInterface As MIDETRA.DTM.GUI.Interface.Remoting.IGUIParameter) As MIDETRA.DTM.GUI.Interface.Remoting.IGUIParameter
            ' Being Shared, this needs no stub instance. The lookup result is only cast, not
            ' wrapped in a new CRemoteParameter, and a Nothing result stays Nothing after the
            ' CType.
            Return CType(CRemoteObject.GetSourceInterface(aInterface, GetType(MIDETRA.DTM.GUI.Interface.Remoting.IGUIParameter)), MIDETRA.DTM.GUI.Interface.Remoting.IGUIParameter)
        End Function
        ''' <summary>
        ''' Returns the wrapped parameter itself, not this stub.
        ''' </summary>
        Public Overrides ReadOnly Property DispatchInterface() As Object
            Get
                ' A call made through this Object reaches the wrapped parameter directly. It
                ' therefore skips the CRemoteNavigationNode.GetProxyInterface mapping that
                ' PersistentValue and ToolTipText apply to the node.
                Return m_Parameter
            End Get
        End Property
        ''' <summary>
        ''' Like the other plain properties below, this reads the wrapped parameter on every access.
        ''' Nothing is cached in the stub, so two reads can differ if the parameter changes in
        ''' between.
        ''' </summary>
        Public ReadOnly Property DefaultValue() As String Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIParameter.DefaultValue
            Get
                Return m_Parameter.DefaultValue
            End Get
        End Property
        ''' <summary>
        ''' astrClient is forwarded unchanged, and the wrapped parameter's result is returned as is.
        ''' DoPreEdit behaves the same way.
        ''' </summary>
        Public Function DoPostEdit(ByVal astrClient As String) As Boolean Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIParameter.DoPostEdit
            Return m_Parameter.DoPostEdit(astrClient)
        End Function
        ''' <summary>
        ''' Nothing in this stub changes between DoPreEdit and DoPostEdit. Any pairing of the two
        ''' calls, or use of astrClient to tell callers apart, is left to the wrapped parameter.
        ''' </summary>
        Public Function DoPreEdit(ByVal astrClient As String) As Boolean Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIParameter.DoPreEdit
            Return m_Parameter.DoPreEdit(astrClient)
        End Function
        ''' <summary>
        ''' Returns the unwrapped control. Only the creator table path wraps it in a
        ''' CRemoteExternalControl.
        ''' </summary>
        Public Function GetExternalControl() As MIDETRA.DTM.GUI.Interface.Remoting.IGUIExternalControl Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIParameter.GetExternalControl
            ' No control is cached here, so each call asks the wrapped parameter again.
            ' CreateExternalControl does the same for each creator-table request, then wraps the
            ' result.
            Return m_Parameter.GetExternalControl()
        End Function
        Public ReadOnly Property Help() As String Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIParameter.Help
            Get
                Return m_Parameter.Help
            End Get
        End Property
        Public ReadOnly Property IsAction() As Boolean Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIParameter.IsAction
            Get
                Return m_Parameter.IsAction
            End Get
        End Property
        ''' <summary>
        ''' The command, communication and device error flags are three separate forwarded reads. A
        ''' caller testing all three gets values read at different moments, not one snapshot of the
        ''' parameter's state.
        ''' </summary>
        Public ReadOnly Property IsCommandError() As Boolean Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIParameter.IsCommandError
            Get
                Return m_Parameter.IsCommandError
            End Get
        End Property
        Public ReadOnly Property IsCommunicationError() As Boolean Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIParameter.IsCommunicationError
            Get
                Return m_Parameter.IsCommunicationError
            End Get
        End Property
        Public ReadOnly Property IsDeviceError() As Boolean Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIParameter.IsDeviceError
            Get
                Return m_Parameter.IsDeviceError
            End Get
        End Property
        Public ReadOnly Property IsExecute() As Boolean Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIParameter.IsExecute
            Get
                Return m_Parameter.IsExecute
            End Get
        End Property
        ''' <summary>
        ''' Forwarded unchanged. This stub holds no edit state of its own to combine with the flag.
        ''' </summary>
        Public ReadOnly Property IsInvalidModified() As Boolean Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIParameter.IsInvalidModified
            Get
                Return m_Parameter.IsInvalidModified
            End Get
        End Property
        ''' <summary>
        ''' Only reports the flag. No value or range string in this class is parsed or converted to
        ''' a number, whatever this returns.
        ''' </summary>
        Public ReadOnly Property IsNumeric() As Boolean Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIParameter.IsNumeric
            Get
                Return m_Parameter.IsNumeric
            End Get
        End Property
        ''' <summary>
        ''' Both overloads forward to the matching overload of the wrapped parameter, with aValue
        ''' passed as given.
        ''' </summary>
        Public Function IsOutOfRange() As Boolean Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIParameter.IsOutOfRange
            Return m_Parameter.IsOutOfRange()
        End Function
        Public Function IsOutOfRange(ByVal aValue As String) As Boolean Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIParameter.IsOutOfRange
            ' aValue is not trimmed, parsed or checked for Nothing first. Any validation of the
            ' candidate text happens in the wrapped parameter.
            Return m_Parameter.IsOutOfRange(aValue)
        End Function
        Public ReadOnly Property IsReadable() As Boolean Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIParameter.IsReadable
            Get
                Return m_Parameter.IsReadable
            End Get
        End Property
        ''' <summary>
        ''' IsReadable and IsWriteable are independent reads. Value is ReadOnly here, so this class
        ''' has no write path that would need to consult IsWriteable.
        ''' </summary>
        Public ReadOnly Property IsWriteable() As Boolean Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIParameter.IsWriteable
            Get
                Return m_Parameter.IsWriteable
            End Get
        End Property
        Public ReadOnly Property Label() As String Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIParameter.Label
            Get
                Return m_Parameter.Label
            End Get
        End Property
        ''' <summary>
        ''' aNode is forwarded as given here. PersistentValue and ToolTipText first pass it through
        ''' CRemoteNavigationNode.GetProxyInterface.
        ''' </summary>
        Public ReadOnly Property UiLabel(ByVal aNode As MIDETRA.DTM.GUI.Interface.Remoting.IGUINavigationNode) As String Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIParameter.UiLabel
            Get
                Return m_Parameter.UiLabel(aNode)
            End Get
        End Property
        Public ReadOnly Property Name() As String Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIParameter.Name
            Get
                Return m_Parameter.Name
            End Get
        End Property
        ''' <summary>
        ''' The index is passed through with no range check against any image list. ValueIconIndex
        ''' behaves the same way.
        ''' </summary>
        Public ReadOnly Property ParameterIconIndex() As Integer Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIParameter.ParameterIconIndex
            Get
                Return m_Parameter.ParameterIconIndex
            End Get
        End Property
        Public ReadOnly Property PersistentValue(ByVal aNode As MIDETRA.DTM.GUI.Interface.Remoting.IGUINavigationNode) As String Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIParameter.PersistentValue
            Get
                ' The node is mapped through CRemoteNavigationNode.GetProxyInterface before the
                ' wrapped parameter sees it. ToolTipText does the same.
                Return m_Parameter.PersistentValue(CRemoteNavigationNode.GetProxyInterface(aNode))
            End Get
        End Property
        ''' <summary>
        ''' The count is forwarded on its own. Nothing here checks it against the lengths of the
        ''' RangeMinValues or RangeMaxValues arrays.
        ''' </summary>
        Public ReadOnly Property RangeCount() As Integer Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIParameter.RangeCount
            Get
                Return m_Parameter.RangeCount
            End Get
        End Property
        ''' <summary>
        ''' The absolute bound stays text exactly as the wrapped parameter gives it.
        ''' RangeMinValueAbsolute is handled the same way, with no numeric conversion even when
        ''' IsNumeric is True.
        ''' </summary>
        Public ReadOnly Property RangeMaxValueAbsolute() As String Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIParameter.RangeMaxValueAbsolute
            Get
                Return m_Parameter.RangeMaxValueAbsolute
            End Get
        End Property
        ''' <summary>
        ''' The array from the wrapped parameter is returned directly, and this wrapper makes no
        ''' copy of its own. RangeMinValues, ValueList and RawDisplayList work the same way.
        ''' </summary>
        Public ReadOnly Property RangeMaxValues() As String() Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIParameter.RangeMaxValues
            Get
                Return m_Parameter.RangeMaxValues
            End Get
        End Property
        Public ReadOnly Property RangeMinValueAbsolute() As String Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIParameter.RangeMinValueAbsolute
            Get
                Return m_Parameter.RangeMinValueAbsolute
            End Get
        End Property
        Public ReadOnly Property RangeMinValues() As String() Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIParameter.RangeMinValues
            Get
                Return m_Parameter.RangeMinValues
            End Get
        End Property
        Public ReadOnly Property ShortName() As String Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIParameter.ShortName
            Get
                Return m_Parameter.ShortName
            End Get
        End Property
        ''' <summary>
        ''' Source, State and Style return DataBinding enum values unchanged. No mapping between
        ''' local and remote enum types happens in this stub.
        ''' </summary>
        Public ReadOnly Property Source() As MIDETRA.DTM.Model.DataBinding.ParameterSource Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIParameter.Source
            Get
                Return m_Parameter.Source
            End Get
        End Property
        Public ReadOnly Property State() As MIDETRA.DTM.Model.DataBinding.ParameterState Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIParameter.State
            Get
                Return m_Parameter.State
            End Get
        End Property
        ''' <summary>
        ''' The text is forwarded whatever State reports. Pairing it with an error state is up to
        ''' the caller.
        ''' </summary>
        Public ReadOnly Property StateErrorText() As String Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIParameter.StateErrorText
            Get
                Return m_Parameter.StateErrorText
            End Get
        End Property
        Public ReadOnly Property Style() As MIDETRA.DTM.Model.DataBinding.ParameterStyle Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIParameter.Style
            Get
                Return m_Parameter.Style
            End Get
        End Property
        ''' <summary>
        ''' Only reports the length. No string returned by this class is truncated or padded to it.
        ''' </summary>
        Public ReadOnly Property TextLength() As Integer Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIParameter.TextLength
            Get
                Return m_Parameter.TextLength
            End Get
        End Property
        Public ReadOnly Property ToolTipText(ByVal aNode As MIDETRA.DTM.GUI.Interface.Remoting.IGUINavigationNode) As String Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIParameter.ToolTipText
            Get
                ' A Nothing node is handed to CRemoteNavigationNode.GetProxyInterface unchanged.
                ' Its result, whatever it is, goes straight to the wrapped parameter.
                Return m_Parameter.ToolTipText(CRemoteNavigationNode.GetProxyInterface(aNode))
            End Get
        End Property
        Public ReadOnly Property Unit() As String Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIParameter.Unit
            Get
                Return m_Parameter.Unit
            End Get
        End Property
        ''' <summary>
        ''' Value and TimeStamp are separate forwarded reads. A caller fetching both can get a value
        ''' and a time stamp taken at different moments.
        ''' </summary>
        Public ReadOnly Property Value() As String Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIParameter.Value
            Get
                Return m_Parameter.Value
            End Get
        End Property
        Public ReadOnly Property TimeStamp() As Date Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIParameter.TimeStamp
            Get
                ' The Date is returned as the wrapped parameter supplies it. No time zone or kind
                ' conversion happens here.
                Return m_Parameter.TimeStamp
            End Get
        End Property
        Public ReadOnly Property ValueIconIndex() As Integer Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIParameter.ValueIconIndex
            Get
                Return m_Parameter.ValueIconIndex
            End Get
        End Property
        Public ReadOnly Property ValueList() As String() Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIParameter.ValueList
            Get
                ' ValueList and RawDisplayList are fetched by separate calls. Nothing here checks
                ' that the two arrays have matching lengths or order.
                Return m_Parameter.ValueList
            End Get
        End Property
        Public ReadOnly Property RawDisplayList() As String() Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIParameter.RawDisplayList
            Get
                Return m_Parameter.RawDisplayList
            End Get
        End Property
        ''' <summary>
        ''' Only reports the flag. Strings from Value, ValueList or RawDisplayList are not
        ''' upper-cased by this stub.
        ''' </summary>
        Public ReadOnly Property IsUpperCase() As System.Boolean Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIParameter.IsUpperCase
            Get
                Return m_Parameter.IsUpperCase
            End Get
        End Property
        Public ReadOnly Property ProtectedByEdit() As Boolean Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIParameter.ProtectedByEdit
            Get
                Return m_Parameter.ProtectedByEdit
            End Get
        End Property
        ''' <summary>
        ''' This is the only Sub in this wrapper. The flag goes to the same wrapped parameter that
        ''' ProtectedByEdit reads from.
        ''' </summary>
        Public Sub SetProtectedByEdit(ByVal abValue As Boolean) Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIParameter.SetProtectedByEdit
            ' The stub keeps no copy of the flag, so there is nothing here to keep in sync. The
            ' next ProtectedByEdit read reports whatever the wrapped parameter then holds.
            m_Parameter.SetProtectedByEdit(abValue)
        End Sub
    End Class
End Namespace
