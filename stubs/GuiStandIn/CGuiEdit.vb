' Stand-in for a DTM GUI (its other part): it edits, transfers and watches the data set through the stubs.
Imports System.Collections
Imports MIDETRA.DTM.GUI.Interface.Remoting
Imports MIDETRA.DTM.Remoting

Namespace GuiStandIn

    Partial Public Class CGui

        ''' <summary>
        ''' The GUI's observer, registered with the data server stub.
        ''' </summary>
        Public Function RegisterObserver(ByVal astrInvokeId As String, ByVal astrFunctionId As String) As CGuiObserver
            Dim lObserver As New CGuiObserver(astrInvokeId, astrFunctionId)
            CType(m_DataServer, IGUIDataServer).RegisterGuiObserver(0, lObserver)
            Return lObserver
        End Function

        ''' <summary>
        ''' An observer of the GUI registered with the mirror stub for the group (RegisterGroup),
        ''' or with abRegister False deregistered (DeregisterGroup); the mirror's answer.
        ''' </summary>
        Public Function RegisterGroup(ByVal aObserver As CGuiObserver, ByVal astrGroupId As String, ByVal abRegister As Boolean) As Boolean
            If abRegister Then Return Mirror.RegisterGroup(astrGroupId, String.Empty, aObserver, False)
            Return Mirror.DeregisterGroup(astrGroupId, String.Empty, aObserver, False)
        End Function

        ''' <summary>
        ''' The data server as the GUI reaches it (its stub).
        ''' </summary>
        Public ReadOnly Property DataServer() As IGUIDataServer
            Get
                Return CType(m_DataServer, IGUIDataServer)
            End Get
        End Property

        ''' <summary>
        ''' The mirror as the GUI reaches it (its stub).
        ''' </summary>
        Public ReadOnly Property Mirror() As IGUIMirror
            Get
                Return CType(m_Mirror, IGUIMirror)
            End Get
        End Property

        ''' <summary>
        ''' The stub of the data server's sub-object of interface aType (data state, communicator),
        ''' else of the mirror's (environment).
        ''' </summary>
        Public Function Part(ByVal aType As System.Type) As Object
            Dim lStub As CRemoteStub = m_DataServer.CreateStub(aType)
            If lStub Is Nothing Then lStub = m_Mirror.CreateStub(aType)
            Return lStub
        End Function

        ''' <summary>
        ''' Asks the user (OK or Cancel) through the mirror's environment; the answer's name.
        ''' </summary>
        Public Function Ask(ByVal astrQuestion As String) As String
            Dim lEnvironment As IGUIAppEnvironment = CType(m_Mirror.CreateStub(GetType(IGUIAppEnvironment)), IGUIAppEnvironment)
            Return lEnvironment.DisplayMessage(astrQuestion, Nothing, System.Windows.Forms.MessageBoxButtons.OKCancel).ToString()
        End Function

        ''' <summary>
        ''' Edits the parameter as a GUI does: DoPreEdit, the mirror's EditParameter with the
        ''' parameter's stub, DoPostEdit; the edit's result.
        ''' </summary>
        Public Function Edit(ByVal astrInvokeId As String, ByVal astrName As String, ByVal astrValue As String) As Boolean
            Dim lParameter As IGUIParameter = CType(m_Mirror.CreateStub(GetType(IGUIParameter), astrName), IGUIParameter)
            lParameter.DoPreEdit(astrInvokeId)
            Edit = Mirror.EditParameter(astrInvokeId, lParameter, astrValue)
            lParameter.DoPostEdit(astrInvokeId)
        End Function

        ''' <summary>
        ''' The parameter's view, read through its stub.
        ''' </summary>
        Public Function ShowParameter(ByVal astrName As String) As Hashtable
            Dim lParameter As IGUIParameter = CType(m_Mirror.CreateStub(GetType(IGUIParameter), astrName), IGUIParameter)
            Dim lShown As New Hashtable
            lShown("Value") = lParameter.Value
            lShown("Unit") = lParameter.Unit
            lShown("RangeMinValues") = lParameter.RangeMinValues
            lShown("RangeMaxValues") = lParameter.RangeMaxValues
            lShown("ValueList") = lParameter.ValueList
            lShown("IsNumeric") = lParameter.IsNumeric
            lShown("IsUpperCase") = lParameter.IsUpperCase
            lShown("IsReadable") = lParameter.IsReadable
            lShown("IsWriteable") = lParameter.IsWriteable
            lShown("IsOutOfRange") = lParameter.IsOutOfRange()
            lShown("State") = lParameter.State
            lShown("StateErrorText") = lParameter.StateErrorText
            lShown("Source") = lParameter.Source
            lShown("ProtectedByEdit") = lParameter.ProtectedByEdit
            lShown("ShortName") = lParameter.ShortName
            lShown("TimeStamp") = lParameter.TimeStamp
            lShown("RawDisplayList") = lParameter.RawDisplayList
            lShown("IsAction") = lParameter.IsAction
            lShown("IsExecute") = lParameter.IsExecute
            lShown("ParameterIconIndex") = lParameter.ParameterIconIndex
            lShown("ValueIconIndex") = lParameter.ValueIconIndex
            lShown("IsCommunicationError") = lParameter.IsCommunicationError
            lShown("IsCommandError") = lParameter.IsCommandError
            Return lShown
        End Function

        ''' <summary>
        ''' The GUI begins (abBegin) or ends its edit of the node of that id (DoPreEdit or
        ''' DoPostEdit through the node's stub); the node's answer.
        ''' </summary>
        Public Function EditNode(ByVal astrInvokeId As String, ByVal astrNodeId As String, ByVal abBegin As Boolean) As Boolean
            Dim lNode As IGUINavigationNode = CType(m_Mirror.CreateStub(GetType(IGUINavigationNode), "GetGroup", astrNodeId), IGUINavigationNode)
            If abBegin Then Return lNode.DoPreEdit(astrInvokeId)
            Return lNode.DoPostEdit(astrInvokeId)
        End Function

    End Class

End Namespace
