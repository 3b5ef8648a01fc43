' Stand-in for the outside assembly MIDETRA.DTM.FDT.Runtime: the parameter and parameter list interfaces.
Namespace MIDETRA.DTM.FDT.Runtime

    Public Interface IRTParameter
        ReadOnly Property FullName() As String
        ReadOnly Property IsDirectory() As Boolean
        ReadOnly Property Label() As String
        Property Value() As Object
        Function ReadFromDtmVariable(ByVal aDOMNode As System.Xml.XmlElement) As Boolean
        Function WriteToDocVariable(ByVal aDOMNode As System.Xml.XmlElement) As Boolean
        Function WriteToDtmVariable(ByVal aDOMNode As System.Xml.XmlElement) As Boolean
    End Interface

    Public Interface IRTParameter2
        Inherits IRTParameter
        ReadOnly Property ShortName() As String
        Function ReadFromPropBag(ByVal astrBlockName As String, ByVal aPropBag As CRTPropertyBag) As Boolean
        Function WriteToPropBag(ByVal astrBlockName As String, ByVal aHistory As Global.ICS.Libraries.ProcessModel.IProcessHistory, ByVal aPropBag As CRTPropertyBag) As Boolean
        Function Audit(ByVal aOriginator As Global.ICS.Libraries.ProcessModel.IHistoryLinkOriginator, ByVal aHistory As Global.ICS.Libraries.ProcessModel.IProcessHistory, ByVal aAudit As ArrayList) As Boolean
        Sub SetLocked(ByVal aLocked As Boolean)
        Function CompareDtmVariable(ByVal aDOMNode As System.Xml.XmlElement) As Boolean
        Function ReadFromDtmItem(ByVal aDOMNode As System.Xml.XmlElement, ByVal bDeviceAccess As Boolean) As Boolean
        Function WriteToDtmItem(ByVal aDOMNode As System.Xml.XmlElement, ByVal bDeviceAccess As Boolean) As Boolean
        Function WriteToDtmItemInfo(ByVal aDOMNode As System.Xml.XmlElement) As Boolean
    End Interface

    Public Interface IRTParameterList
        ReadOnly Property ParameterNames() As String()
        Function First() As IRTParameter
        Function FirstChildOf(ByVal aCurrent As IRTParameter) As IRTParameter
        Function Lookup(ByVal aFullName As String) As IRTParameter
        Function NextOf(ByVal aCurrent As IRTParameter) As IRTParameter
    End Interface

End Namespace
