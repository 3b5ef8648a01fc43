' Stand-in for the outside assembly MIDETRA.DTM.Model.DataModel: the device parameter of the data model.
Namespace MIDETRA.DTM.Model.DataModel

    ''' <summary>
    ''' Transaction id of a parameter that only a command carries (a Com element of the
    ''' description's Request or Response).
    ''' </summary>
    Friend Class CComTransId
        Implements Global.ICS.Libraries.ProcessModel.IProcessTransId

        Friend ReadOnly Command As String
        Friend ReadOnly Desc As System.Xml.XmlElement

        Friend Sub New(ByVal astrCommand As String, ByVal aDesc As System.Xml.XmlElement)
            Command = astrCommand
            Desc = aDesc
        End Sub
    End Class

    ''' <summary>
    ''' Semantic information of a parameter: FDT data type, item kind and semantic ids per
    ''' application domain.
    ''' </summary>
    Public Class CParameterSemantic

        Public ReadOnly Property Type() As String
            Get
                Throw New NotImplementedException()
            End Get
        End Property

        Public ReadOnly Property Kind() As String
            Get
                Throw New NotImplementedException()
            End Get
        End Property

        Public ReadOnly Property Domains() As String()
            Get
                Throw New NotImplementedException()
            End Get
        End Property

        Public ReadOnly Property DomainValue(ByVal astrDomain As String) As String
            Get
                Throw New NotImplementedException()
            End Get
        End Property
    End Class

    ''' <summary>
    ''' State flags of a parameter value.
    ''' </summary>
    Public Class CParameterState

        Public ReadOnly Property IsChanged() As Boolean
            Get
                Throw New NotImplementedException()
            End Get
        End Property

        Public ReadOnly Property IsOutOfRange() As Boolean
            Get
                Throw New NotImplementedException()
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Selection conditions over the parameter state.
    ''' </summary>
    Public Class CParameterSelectState

        ''' <summary>
        ''' Selects every parameter.
        ''' </summary>
        Public Shared ReadOnly Property All() As Global.ICS.Libraries.ProcessModel.IProcessObjectSelectCondition
            Get
                Throw New NotImplementedException()
            End Get
        End Property
    End Class

    ''' <summary>
    ''' A parameter of a block: value, ranges, enumerations, access and GUI properties.
    ''' </summary>
    Public Class CParameter
        Inherits Global.ICS.Libraries.ProcessModel.CProcessTag

        ''' <summary>
        ''' Who controls the parameter while it is registered.
        ''' </summary>
        Public Enum eControlingContext
            CxcontGui
        End Enum

        Public Enum eCompare
            CompareWithOffline
            CompareWithOnline
        End Enum

        Private m_Name As String
        Private m_DataType As System.TypeCode
        Private m_GlobalData As IMirrorGlobalData
        Private m_Desc As System.Xml.XmlElement
        Private m_strDefault As String = String.Empty

        ''' <summary>
        ''' Parameter created for a communication transaction id.
        ''' </summary>
        Public Sub New(ByVal aTransId As Global.ICS.Libraries.ProcessModel.IProcessTransId)
            MyBase.New()
            Dim lTransId As CComTransId = CType(aTransId, CComTransId)
            m_Name = lTransId.Desc.GetAttribute("Name")
            m_DataType = CType([Enum].Parse(GetType(System.TypeCode), lTransId.Desc.GetAttribute("Type")), System.TypeCode)
            Load(lTransId.Desc)
        End Sub

        Public Sub New(ByVal astrName As String, ByVal aDataType As System.TypeCode, ByVal aGlobalData As IMirrorGlobalData)
            MyBase.New()
            m_Name = astrName
            m_DataType = aDataType
            m_GlobalData = aGlobalData
        End Sub

        Protected Sub New(ByVal aParam As CParameter, ByVal aProvider As Global.ICS.Libraries.Core.ICloneProvider)
            MyBase.New()
            Throw New NotImplementedException()
        End Sub

        ''' <summary>
        ''' Keeps the description of the parameter; the value starts as its Default.
        ''' </summary>
        Friend Sub Load(ByVal aDesc As System.Xml.XmlElement)
            m_Desc = aDesc
            m_strDefault = aDesc.GetAttribute("Default")
            m_Value = New Global.ICS.Libraries.ProcessModel.CProcessValue(m_strDefault, m_DataType)
        End Sub

#Region " Selection conditions "

        Public Shared Function GetStateCondition(ByVal astrState As String, ByVal astrValue As String) As Global.ICS.Libraries.ProcessModel.IProcessObjectSelectCondition
            Throw New NotImplementedException()
        End Function

        Public Shared Function GetSemanticCondition() As Global.ICS.Libraries.ProcessModel.IProcessObjectSelectCondition
            Throw New NotImplementedException()
        End Function

#End Region

#Region " Names and texts "

        Public ReadOnly Property Name() As String
            Get
                Return m_Name
            End Get
        End Property

        Public Overridable ReadOnly Property ShortName() As String
            Get
                Throw New NotImplementedException()
            End Get
        End Property

        Public Overridable ReadOnly Property Label() As String
            Get
                Throw New NotImplementedException()
            End Get
        End Property

        Public ReadOnly Property Help() As String
            Get
                Throw New NotImplementedException()
            End Get
        End Property

        Public ReadOnly Property Unit() As String
            Get
                Throw New NotImplementedException()
            End Get
        End Property

        Public ReadOnly Property ErrorText() As String
            Get
                Throw New NotImplementedException()
            End Get
        End Property

        Public ReadOnly Property Semantic() As CParameterSemantic
            Get
                Throw New NotImplementedException()
            End Get
        End Property

        ''' <summary>
        ''' Value text of the parameter for the given navigation node.
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal aNode As Global.MIDETRA.DTM.GUI.Interface.Remoting.IGUINavigationNode) As String
            Get
                Throw New NotImplementedException()
            End Get
        End Property

        Public Function GetUiLabel(ByVal astrValue As String) As String
            Throw New NotImplementedException()
        End Function

#End Region

#Region " Value "

        Public ReadOnly Property DataType() As System.TypeCode
            Get
                Return m_DataType
            End Get
        End Property

        Public ReadOnly Property Style() As Global.MIDETRA.DTM.Model.DataBinding.ParameterStyle
            Get
                Throw New NotImplementedException()
            End Get
        End Property

        Public ReadOnly Property IsNumeric() As Boolean
            Get
                Throw New NotImplementedException()
            End Get
        End Property

        Public ReadOnly Property DefaultValue() As String
            Get
                Return m_strDefault
            End Get
        End Property

        Public ReadOnly Property TimeStamp() As Date
            Get
                Throw New NotImplementedException()
            End Get
        End Property

        Public ReadOnly Property TextLength() As Integer
            Get
                Throw New NotImplementedException()
            End Get
        End Property

        Public ReadOnly Property ValueList() As String()
            Get
                Throw New NotImplementedException()
            End Get
        End Property

        Public ReadOnly Property RawDisplayList() As String()
            Get
                Throw New NotImplementedException()
            End Get
        End Property

        Public Property ParameterSource() As Global.MIDETRA.DTM.Model.DataBinding.ParameterSource
            Get
                Throw New NotImplementedException()
            End Get
            Set(ByVal Value As Global.MIDETRA.DTM.Model.DataBinding.ParameterSource)
                Throw New NotImplementedException()
            End Set
        End Property

        ''' <summary>
        ''' False, aValue unchanged, while the value is empty.
        ''' </summary>
        Public Function GetValue(ByRef aValue As Object) As Boolean
            If m_Value Is Nothing Then Return False
            Return m_Value.GetValue(aValue)
        End Function

        Public Function GetValue(ByVal aOriginator As Global.ICS.Libraries.ProcessModel.IHistoryOriginator, ByVal aHistory As Global.ICS.Libraries.ProcessModel.IProcessHistory) As Global.ICS.Libraries.ProcessModel.CProcessValue
            Throw New NotImplementedException()
        End Function

        ''' <summary>
        ''' Stores the value converted to the parameter's data type, with its time stamp; False
        ''' (value unchanged) for an empty value or one that does not convert.
        ''' </summary>
        Public Function SetValue(ByVal aValue As Global.ICS.Libraries.ProcessModel.CProcessValue, Optional ByVal abForced As Boolean = False) As Boolean
            Dim lObject As Object = Nothing
            If aValue Is Nothing OrElse Not aValue.GetValue(lObject) Then Return False
            Dim lValue As New Global.ICS.Libraries.ProcessModel.CProcessValue(lObject, m_DataType)
            If lValue.IsEmpty Then Return False
            lValue.TimeStamp = aValue.TimeStamp
            m_Value = lValue
            Return True
        End Function

        Public Function SetValueModified(ByVal astrClient As String, ByVal aValue As Global.ICS.Libraries.ProcessModel.CProcessValue) As Boolean
            Throw New NotImplementedException()
        End Function

        Public Function GetClassRawValue(ByVal astrDisplayValue As String) As Global.ICS.Libraries.ProcessModel.CProcessValue
            Throw New NotImplementedException()
        End Function

        Public Function GetClassDisplayValue() As String
            Throw New NotImplementedException()
        End Function

        Public Function GetClassDisplayValue(ByVal aValue As Global.ICS.Libraries.ProcessModel.CProcessValue) As String
            Throw New NotImplementedException()
        End Function

        ''' <summary>
        ''' Display names of the enumeration entries; aRawValues gets the raw value of each entry.
        ''' </summary>
        Public Function GetRawDispValues(ByRef aRawValues() As Global.ICS.Libraries.ProcessModel.CProcessValue) As String()
            Throw New NotImplementedException()
        End Function

#End Region

#Region " Ranges "

        Public ReadOnly Property Range() As Global.ICS.Libraries.ProcessModel.CProcessRange
            Get
                Throw New NotImplementedException()
            End Get
        End Property

        Public ReadOnly Property RangeCount() As Integer
            Get
                Throw New NotImplementedException()
            End Get
        End Property

        Public ReadOnly Property RangeMinValues() As String()
            Get
                Throw New NotImplementedException()
            End Get
        End Property

        Public ReadOnly Property RangeMaxValues() As String()
            Get
                Throw New NotImplementedException()
            End Get
        End Property

        Public Function IsValueOutOfRange(ByVal astrValue As String) As Boolean
            Throw New NotImplementedException()
        End Function

        ''' <summary>
        ''' True when the text is a number in XML notation.
        ''' </summary>
        Protected Shared Function IsXmlNumeric(ByVal astrValue As String) As Boolean
            Throw New NotImplementedException()
        End Function

#End Region

#Region " State and access "

        Public ReadOnly Property State() As CParameterState
            Get
                Throw New NotImplementedException()
            End Get
        End Property

        Public ReadOnly Property ErrorCode() As Global.ICS.Libraries.ProcessModel.CProcessTagErrorCode
            Get
                Throw New NotImplementedException()
            End Get
        End Property

        Public Sub ClearError()
            Throw New NotImplementedException()
        End Sub

        Public ReadOnly Property IsNonPersistent() As Boolean
            Get
                Throw New NotImplementedException()
            End Get
        End Property

        Public ReadOnly Property IsReadable() As Boolean
            Get
                Throw New NotImplementedException()
            End Get
        End Property

        Public ReadOnly Property IsWriteable() As Boolean
            Get
                Throw New NotImplementedException()
            End Get
        End Property

        Public ReadOnly Property IsAction() As Boolean
            Get
                Throw New NotImplementedException()
            End Get
        End Property

        Public ReadOnly Property IsExecute() As Boolean
            Get
                Throw New NotImplementedException()
            End Get
        End Property

        Public ReadOnly Property IsInvalid() As Boolean
            Get
                Throw New NotImplementedException()
            End Get
        End Property

        Public ReadOnly Property IsModified() As Boolean
            Get
                Throw New NotImplementedException()
            End Get
        End Property

        Public ReadOnly Property IsInvalidModified() As Boolean
            Get
                Throw New NotImplementedException()
            End Get
        End Property

        Public Property ProtectedByEdit() As Boolean
            Get
                Throw New NotImplementedException()
            End Get
            Set(ByVal Value As Boolean)
                Throw New NotImplementedException()
            End Set
        End Property

        Public Sub SetEnabled(ByVal astrKey As String, ByVal abEnabled As Boolean)
            Throw New NotImplementedException()
        End Sub

        Public Function DoPreEdit(ByVal astrClient As String) As Boolean
            Throw New NotImplementedException()
        End Function

        Public Function DoPostEdit(ByVal astrClient As String) As Boolean
            Throw New NotImplementedException()
        End Function

        Public Function EditValue(ByVal astrInvokeId As String, ByVal astrValue As String, ByVal aMirror As Global.MIDETRA.DTM.Model.DataServer.CMirror) As Boolean
            Throw New NotImplementedException()
        End Function

        Public Function GetExternalControlDepend() As Global.MIDETRA.DTM.Model.PrivateFunctions.CFunctionDepend
            Throw New NotImplementedException()
        End Function

#End Region

#Region " Icons and trace "

        Public ReadOnly Property IconIndex() As Integer
            Get
                Throw New NotImplementedException()
            End Get
        End Property

        Public ReadOnly Property ValueIconIndex() As Integer
            Get
                Throw New NotImplementedException()
            End Get
        End Property

        Public ReadOnly Property EventLog() As Global.ICS.Libraries.EventLog.IEventLog
            Get
                Throw New NotImplementedException()
            End Get
        End Property

#End Region

#Region " Cloning "

        Public Overridable Function SelfClone(ByVal aProvider As Global.ICS.Libraries.Core.ICloneProvider) As Global.ICS.Libraries.Core.ICloneSource
            Return New CParameter(Me, aProvider)
        End Function

#End Region

    End Class

End Namespace
