' Stand-in for the outside assembly MIDETRA.DTM.Model.DataModel: the parameter block of the data model.
Namespace MIDETRA.DTM.Model.DataModel

    ''' <summary>
    ''' Data shared by all objects of one mirror: label formatting for the GUI texts.
    ''' </summary>
    Public Interface IMirrorGlobalData
        ReadOnly Property LabelFormatter() As CLabelFormatter
    End Interface

    ''' <summary>
    ''' Builds the GUI label of a node or separator from its text and its help text.
    ''' </summary>
    Public Class CLabelFormatter

        Public Function BuildLabel(ByVal astrText As String, ByVal astrHelp As String) As String
            Throw New NotImplementedException()
        End Function
    End Class

    ''' <summary>
    ''' A block of parameters; its tags are created through CreateTag.
    ''' </summary>
    Public MustInherit Class CBlock
        Inherits Global.ICS.Libraries.ProcessModel.CProcessBlock

        Protected m_GlobalData As IMirrorGlobalData

        Public Sub New(ByVal aGlobalData As IMirrorGlobalData)
            MyBase.New()
            m_GlobalData = aGlobalData
        End Sub

        Protected Sub New(ByVal aBlock As CBlock, ByVal aProvider As Global.ICS.Libraries.Core.ICloneProvider)
            MyBase.New()
            m_GlobalData = aBlock.m_GlobalData
            Throw New NotImplementedException()
        End Sub

        ''' <summary>
        ''' Factory of the block's tags.
        ''' </summary>
        Protected MustOverride Function CreateTag(ByVal astrName As String, ByVal aType As System.TypeCode) As Global.ICS.Libraries.ProcessModel.CProcessTag

        Public ReadOnly Property Tags() As Global.ICS.Libraries.ProcessModel.CProcessTagList
            Get
                Throw New NotImplementedException()
            End Get
        End Property

        Public ReadOnly Property Key() As Global.ICS.Libraries.ProcessModel.CProcessKey
            Get
                Throw New NotImplementedException()
            End Get
        End Property

        Public MustOverride Function SelfClone(ByVal aProvider As Global.ICS.Libraries.Core.ICloneProvider) As Global.ICS.Libraries.Core.ICloneSource

    End Class

End Namespace
