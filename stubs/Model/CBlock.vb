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

        ''' <summary>
        ''' The text, followed by the help text in brackets when there is one.
        ''' </summary>
        Public Function BuildLabel(ByVal astrText As String, ByVal astrHelp As String) As String
            If String.IsNullOrEmpty(astrHelp) Then Return astrText
            Return astrText & " [" & astrHelp & "]"
        End Function
    End Class

    ''' <summary>
    ''' A block of parameters; its tags are created through CreateTag.
    ''' </summary>
    Public MustInherit Class CBlock
        Inherits Global.ICS.Libraries.ProcessModel.CProcessBlock
        Implements Global.ICS.Libraries.Core.ICloneSource

        Protected m_GlobalData As IMirrorGlobalData
        Private ReadOnly m_Tags As New Global.ICS.Libraries.ProcessModel.CProcessTagList

        Public Sub New(ByVal aGlobalData As IMirrorGlobalData)
            MyBase.New()
            m_GlobalData = aGlobalData
        End Sub

        ''' <summary>
        ''' A sub server's copy: the block of the mirror's clone, with a clone of each tag.
        ''' </summary>
        Protected Sub New(ByVal aBlock As CBlock, ByVal aProvider As Global.ICS.Libraries.Core.ICloneProvider)
            MyBase.New()
            m_GlobalData = CType(CType(aProvider, Global.ICS.Libraries.Core.CCloneProvider).CloneOf(aBlock.m_GlobalData), IMirrorGlobalData)
            m_Name = aBlock.m_Name
            For lIndex As Integer = 0 To aBlock.Tags.Count - 1
                m_Tags.Add(CType(CType(aBlock.Tags(lIndex), CParameter).SelfClone(aProvider), Global.ICS.Libraries.ProcessModel.CProcessTag))
            Next
        End Sub

        ''' <summary>
        ''' Factory of the block's tags.
        ''' </summary>
        Protected MustOverride Function CreateTag(ByVal astrName As String, ByVal aType As System.TypeCode) As Global.ICS.Libraries.ProcessModel.CProcessTag

        Public ReadOnly Property Tags() As Global.ICS.Libraries.ProcessModel.CProcessTagList
            Get
                Return m_Tags
            End Get
        End Property

        ''' <summary>
        ''' Takes name and parameters from the description's Block element; each Parameter
        ''' element becomes a tag through CreateTag (Type is a System.TypeCode name; a bit
        ''' enumerator, with Bit entries, holds its value as Int64).
        ''' </summary>
        Friend Sub Load(ByVal aBlock As System.Xml.XmlElement)
            m_Name = aBlock.GetAttribute("Name")
            For Each lDesc As System.Xml.XmlElement In aBlock.SelectNodes("Parameter")
                Dim lType As System.TypeCode = CType([Enum].Parse(GetType(System.TypeCode), lDesc.GetAttribute("Type")), System.TypeCode)
                If lDesc.SelectSingleNode("Bit") IsNot Nothing Then lType = System.TypeCode.Int64
                Dim lParameter As CParameter = CType(CreateTag(lDesc.GetAttribute("Name"), lType), CParameter)
                lParameter.Load(lDesc)
                m_Tags.Add(lParameter)
            Next
        End Sub

        ''' <summary>
        ''' The block's key: its name, without owner and tag.
        ''' </summary>
        Public ReadOnly Property Key() As Global.ICS.Libraries.ProcessModel.CProcessKey
            Get
                Return New Global.ICS.Libraries.ProcessModel.CProcessKey(Nothing, m_Name, Nothing)
            End Get
        End Property

        Public MustOverride Function SelfClone(ByVal aProvider As Global.ICS.Libraries.Core.ICloneProvider) As Global.ICS.Libraries.Core.ICloneSource Implements Global.ICS.Libraries.Core.ICloneSource.SelfClone

        ''' <summary>
        ''' A block is cloned at once; there is no interrupted clone to resume.
        ''' </summary>
        Public Function [Resume](ByVal aReEntryPoint As Global.ICS.Libraries.Core.ICloneReEntryPoint, ByVal aOriginal As Global.ICS.Libraries.Core.ICloneSource, ByVal aProvider As Global.ICS.Libraries.Core.ICloneProvider) As Boolean Implements Global.ICS.Libraries.Core.ICloneSource.Resume
            Return False
        End Function

    End Class

End Namespace
