' Stand-in for the outside assembly ICS.Libraries.ProcessModel: process values, ranges, keys and tag error codes.
Namespace ICS.Libraries.ProcessModel

    ''' <summary>
    ''' A variant value of the process model with the time it was taken.
    ''' </summary>
    Public Class CProcessValue
        Inherits Global.ICS.Libraries.Core.CVariantValue

        ''' <summary>
        ''' The one empty value; callers test for it by reference.
        ''' </summary>
        Public Shared ReadOnly Empty As New CProcessValue(System.TypeCode.Empty)

        Private m_TimeStamp As Date

        ''' <summary>
        ''' An empty value of the data type.
        ''' </summary>
        Public Sub New(ByVal aDataType As System.TypeCode)
            MyBase.New(aDataType)
            m_TimeStamp = Date.UtcNow
        End Sub

        ''' <summary>
        ''' The value as it is; the data type is the value's own.
        ''' </summary>
        Public Sub New(ByVal aValue As Object)
            Me.New(aValue, System.Convert.GetTypeCode(aValue))
        End Sub

        ''' <summary>
        ''' The value converted to the data type.
        ''' </summary>
        Public Sub New(ByVal aValue As Object, ByVal aDataType As System.TypeCode)
            MyBase.New(aDataType)
            SetValue(aValue)
            m_TimeStamp = Date.UtcNow
        End Sub

        Public Property TimeStamp() As Date
            Get
                Return m_TimeStamp
            End Get
            Set(ByVal value As Date)
                m_TimeStamp = value
            End Set
        End Property

        ''' <summary>
        ''' Equal when data type and value are equal (the time stamps are not compared).
        ''' </summary>
        Public Shared Operator =(ByVal aLeft As CProcessValue, ByVal aRight As CProcessValue) As Boolean
            If aLeft Is aRight Then Return True
            If aLeft Is Nothing OrElse aRight Is Nothing Then Return False
            If aLeft.DataType <> aRight.DataType Then Return False
            Dim lLeft As Object = Nothing
            Dim lRight As Object = Nothing
            aLeft.GetValue(lLeft)
            aRight.GetValue(lRight)
            Return Object.Equals(lLeft, lRight)
        End Operator

        Public Shared Operator <>(ByVal aLeft As CProcessValue, ByVal aRight As CProcessValue) As Boolean
            Return Not (aLeft = aRight)
        End Operator

    End Class

    ''' <summary>
    ''' The value ranges of a process tag, each from a minimum to a maximum.
    ''' </summary>
    Public Class CProcessRange

        Private ReadOnly m_Min As New System.Collections.Generic.List(Of CProcessValue)
        Private ReadOnly m_Max As New System.Collections.Generic.List(Of CProcessValue)

        ''' <summary>
        ''' Reads "min..max" (for example "A..Z"); a text without ".." is the range of that one
        ''' value.
        ''' </summary>
        Public Shared Function Parse(ByVal astrRange As String, ByVal aDataType As System.TypeCode) As CProcessRange
            Dim lRange As New CProcessRange
            If astrRange Is Nothing OrElse astrRange.Length = 0 Then Return lRange
            Dim lnSep As Integer = astrRange.IndexOf("..", System.StringComparison.Ordinal)
            Dim lstrMin As String = astrRange
            Dim lstrMax As String = astrRange
            If lnSep >= 0 Then
                lstrMin = astrRange.Substring(0, lnSep)
                lstrMax = astrRange.Substring(lnSep + 2)
            End If
            lRange.m_Min.Add(New CProcessValue(lstrMin, aDataType))
            lRange.m_Max.Add(New CProcessValue(lstrMax, aDataType))
            Return lRange
        End Function

        Public ReadOnly Property Count() As Integer
            Get
                Return m_Min.Count
            End Get
        End Property

        ''' <summary>
        ''' A range without limits.
        ''' </summary>
        Public ReadOnly Property IsTotal() As Boolean
            Get
                Return m_Min.Count = 0
            End Get
        End Property

        Public Function GetMin(ByVal anIndex As Integer) As CProcessValue
            Return m_Min(anIndex)
        End Function

        Public Function GetMax(ByVal anIndex As Integer) As CProcessValue
            Return m_Max(anIndex)
        End Function

        ''' <summary>
        ''' The smallest minimum of all ranges; empty for a range without limits.
        ''' </summary>
        Public ReadOnly Property AbsoluteMin() As CProcessValue
            Get
                Dim lResult As CProcessValue = CProcessValue.Empty
                For Each lValue As CProcessValue In m_Min
                    If lResult Is CProcessValue.Empty OrElse Compare(lValue, lResult) < 0 Then lResult = lValue
                Next
                Return lResult
            End Get
        End Property

        ''' <summary>
        ''' The largest maximum of all ranges; empty for a range without limits.
        ''' </summary>
        Public ReadOnly Property AbsoluteMax() As CProcessValue
            Get
                Dim lResult As CProcessValue = CProcessValue.Empty
                For Each lValue As CProcessValue In m_Max
                    If lResult Is CProcessValue.Empty OrElse Compare(lValue, lResult) > 0 Then lResult = lValue
                Next
                Return lResult
            End Get
        End Property

        ''' <summary>
        ''' True when the value lies within one of the ranges, bounds included. Texts compare
        ''' ordinally.
        ''' </summary>
        Public Function IsBetween(ByVal aValue As CProcessValue) As Boolean
            If aValue Is Nothing OrElse aValue.IsEmpty Then Return False
            For lIndex As Integer = 0 To m_Min.Count - 1
                If Compare(aValue, m_Min(lIndex)) >= 0 AndAlso Compare(aValue, m_Max(lIndex)) <= 0 Then Return True
            Next
            Return False
        End Function

        Private Shared Function Compare(ByVal aLeft As CProcessValue, ByVal aRight As CProcessValue) As Integer
            Dim lLeft As Object = Nothing
            Dim lRight As Object = Nothing
            aLeft.GetValue(lLeft)
            aRight.GetValue(lRight)
            If TypeOf lLeft Is String AndAlso TypeOf lRight Is String Then
                Return String.CompareOrdinal(CStr(lLeft), CStr(lRight))
            End If
            Return System.Collections.Comparer.DefaultInvariant.Compare(lLeft, lRight)
        End Function

    End Class

    ''' <summary>
    ''' The key of a process object: owner, block and tag.
    ''' </summary>
    Public Class CProcessKey

        Private ReadOnly m_Owner As String
        Private ReadOnly m_Block As String
        Private ReadOnly m_Tag As String

        Public Sub New(ByVal astrOwner As String, ByVal astrBlock As String, ByVal astrTag As String)
            m_Owner = astrOwner
            m_Block = astrBlock
            m_Tag = astrTag
        End Sub

        ''' <summary>
        ''' The key as text: its given parts joined by "." (for a block key, the name under which its parameters persist).
        ''' </summary>
        Public Overrides Function ToString() As String
            Dim lParts As New System.Collections.Generic.List(Of String)
            For Each lstrPart As String In New String() {m_Owner, m_Block, m_Tag}
                If Not String.IsNullOrEmpty(lstrPart) Then lParts.Add(lstrPart)
            Next
            Return String.Join(".", lParts.ToArray())
        End Function

    End Class

    ''' <summary>
    ''' The error code of a tag transaction (a command's response code).
    ''' </summary>
    Public Class CProcessTagErrorCode

        Public Enum eClass
            eBusy
            eSucceeded
            eDeviceError
            eCommandError
            eCommunicationError
        End Enum

        Private ReadOnly m_Class As eClass

        ''' <summary>
        ''' The code as the protocol classed it, with its text.
        ''' </summary>
        Public Sub New(ByVal anCode As Integer, ByVal aClass As eClass, ByVal astrText As String)
            Code = anCode
            m_Class = aClass
            Text = astrText
        End Sub

        Public ReadOnly Property Code() As Integer
        Public ReadOnly Property Text() As String

        Public ReadOnly Property [Class]() As eClass
            Get
                Return m_Class
            End Get
        End Property

        Public ReadOnly Property IsSucceeded() As Boolean
            Get
                Return m_Class = eClass.eSucceeded
            End Get
        End Property

        ''' <summary>
        ''' The device did not answer (timeout, abort, no connection).
        ''' </summary>
        Public ReadOnly Property IsCommunicationError() As Boolean
            Get
                Return m_Class = eClass.eCommunicationError
            End Get
        End Property

        Public ReadOnly Property IsDeviceError() As Boolean
            Get
                Return m_Class = eClass.eDeviceError
            End Get
        End Property

        ''' <summary>
        ''' The device answered and refused the command with this code.
        ''' </summary>
        Public ReadOnly Property IsCommandError() As Boolean
            Get
                Return m_Class = eClass.eCommandError
            End Get
        End Property

    End Class

End Namespace
