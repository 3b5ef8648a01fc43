' Stand-in for the outside assembly ICS.Libraries.Core: cloning interfaces, the language table and the variant value.
Namespace ICS.Libraries.Core

    ''' <summary>
    ''' An object that can clone itself with the help of a clone provider.
    ''' </summary>
    Public Interface ICloneSource
        Function SelfClone(ByVal aProvider As ICloneProvider) As ICloneSource
        Function [Resume](ByVal aReEntryPoint As ICloneReEntryPoint, ByVal aOriginal As ICloneSource, ByVal aProvider As ICloneProvider) As Boolean
    End Interface

    ''' <summary>
    ''' Pairs originals with their clones while an object graph is cloned.
    ''' </summary>
    Public Interface ICloneProvider
        Sub Register(ByVal aOriginal As ICloneSource, ByVal aClone As ICloneSource)
        Function SelfCloneOf(ByVal aOriginal As ICloneSource) As ICloneSource
    End Interface

    ''' <summary>
    ''' Pairs the originals with their clones while a sub server's mirror is cloned; an original
    ''' without a clone yet is cloned through its SelfClone.
    ''' </summary>
    Friend Class CCloneProvider
        Implements ICloneProvider

        Private ReadOnly m_Clones As New System.Collections.Generic.Dictionary(Of Object, Object)

        Public Sub Register(ByVal aOriginal As ICloneSource, ByVal aClone As ICloneSource) Implements ICloneProvider.Register
            Pair(aOriginal, aClone)
        End Sub

        Friend Sub Pair(ByVal aOriginal As Object, ByVal aClone As Object)
            m_Clones(aOriginal) = aClone
        End Sub

        Public Function SelfCloneOf(ByVal aOriginal As ICloneSource) As ICloneSource Implements ICloneProvider.SelfCloneOf
            If Not m_Clones.ContainsKey(aOriginal) Then m_Clones(aOriginal) = aOriginal.SelfClone(Me)
            Return CType(m_Clones(aOriginal), ICloneSource)
        End Function

        ''' <summary>
        ''' The clone paired with the original; the original itself when it has none.
        ''' </summary>
        Friend Function CloneOf(ByVal aOriginal As Object) As Object
            If aOriginal Is Nothing OrElse Not m_Clones.ContainsKey(aOriginal) Then Return aOriginal
            Return m_Clones(aOriginal)
        End Function

    End Class

    ''' <summary>
    ''' The point where an interrupted clone resumes.
    ''' </summary>
    Public Interface ICloneReEntryPoint
    End Interface

    ''' <summary>
    ''' A dictionary of texts in one language. A key may hold several texts (a multi-text key).
    ''' </summary>
    Public Class CLanguageTable

        Private ReadOnly m_Texts As New System.Collections.Generic.Dictionary(Of String, System.Collections.Generic.List(Of String))

        ''' <summary>
        ''' Adds a text to the key; a key added again gets one more text.
        ''' </summary>
        Friend Sub AddText(ByVal astrKey As String, ByVal astrText As String)
            If Not m_Texts.ContainsKey(astrKey) Then m_Texts.Add(astrKey, New System.Collections.Generic.List(Of String))
            m_Texts(astrKey).Add(astrText)
        End Sub

        ''' <summary>
        ''' The texts of the key in the order they were added; Nothing for an unknown key.
        ''' </summary>
        Friend Function GetTexts(ByVal astrKey As String) As System.Collections.Generic.List(Of String)
            If astrKey Is Nothing OrElse Not m_Texts.ContainsKey(astrKey) Then Return Nothing
            Return m_Texts(astrKey)
        End Function

    End Class

    ''' <summary>
    ''' A value of one data type (a TypeCode). It is empty until a value is set.
    ''' </summary>
    Public Class CVariantValue

        Public Enum eConvertValue
            Ok
            ENUM_NOT_FOUND
            RAW_CHANGED
        End Enum

        Private ReadOnly m_DataType As System.TypeCode
        Private m_Value As Object

        Public Sub New(ByVal aDataType As System.TypeCode)
            m_DataType = aDataType
        End Sub

        ''' <summary>
        ''' Text that does not convert to the data type gives an empty value.
        ''' </summary>
        Public Shared Function Parse(ByVal astrValue As String, ByVal aDataType As System.TypeCode) As CVariantValue
            Dim lValue As New CVariantValue(aDataType)
            lValue.SetValue(astrValue)
            Return lValue
        End Function

        Public ReadOnly Property DataType() As System.TypeCode
            Get
                Return m_DataType
            End Get
        End Property

        Public ReadOnly Property IsEmpty() As Boolean
            Get
                Return m_Value Is Nothing
            End Get
        End Property

        ''' <summary>
        ''' Returns False and leaves aValue as it is when the value is empty.
        ''' </summary>
        Public Function GetValue(ByRef aValue As Object) As Boolean
            If m_Value Is Nothing Then Return False
            aValue = m_Value
            Return True
        End Function

        ''' <summary>
        ''' Stores aValue converted to the data type; a value that does not convert leaves the
        ''' variant empty.
        ''' </summary>
        Public Sub SetValue(ByVal aValue As Object)
            m_Value = ConvertTo(aValue, m_DataType)
        End Sub

        ''' <summary>
        ''' The value as an Integer; RAW_CHANGED (anValue kept) when it is empty or does not convert.
        ''' </summary>
        Public Function GetConvertValue(ByRef anValue As Integer) As eConvertValue
            Dim lValue As Object = ConvertTo(m_Value, System.TypeCode.Int32)
            If lValue Is Nothing Then Return eConvertValue.RAW_CHANGED
            anValue = CInt(lValue)
            Return eConvertValue.Ok
        End Function

        ''' <summary>
        ''' Stores the text converted to the data type (invariant culture). Text that does not
        ''' convert leaves the variant empty and gives ENUM_NOT_FOUND: it may be the display name
        ''' of an enumeration entry, which only the parameter knows.
        ''' </summary>
        Public Function SetConvertValue(ByVal astrValue As String) As eConvertValue
            SetValue(astrValue)
            If m_Value Is Nothing Then Return eConvertValue.ENUM_NOT_FOUND
            Return eConvertValue.Ok
        End Function

        Private Shared Function ConvertTo(ByVal aValue As Object, ByVal aDataType As System.TypeCode) As Object
            If aValue Is Nothing OrElse TypeOf aValue Is System.DBNull Then Return Nothing
            Select Case aDataType
                Case System.TypeCode.Empty, System.TypeCode.Object, System.TypeCode.DBNull
                    Return aValue
            End Select
            Try
                Return System.Convert.ChangeType(aValue, aDataType, System.Globalization.CultureInfo.InvariantCulture)
            Catch ex As System.FormatException
                Return Nothing
            Catch ex As System.InvalidCastException
                Return Nothing
            Catch ex As System.OverflowException
                Return Nothing
            End Try
        End Function

    End Class

End Namespace
