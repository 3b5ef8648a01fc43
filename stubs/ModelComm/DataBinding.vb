' Stand-in for the outside assembly MIDETRA.DTM.Model.DataBinding: the state, source and style of a parameter as shown to a GUI.
Namespace MIDETRA.DTM.Model.DataBinding

    Public Enum ParameterState
        Valid
        Modified
        Invalid
    End Enum

    Public Enum ParameterSource
        External = 1
    End Enum

    Public Enum ParameterStyle
        SingleValue
        Enumeration
        Bitfield
    End Enum

End Namespace
