' Holds an ordered list of DTM parameters taken from the server's mirror and lets FDT callers walk
' it with First and NextOf or find an entry by name. Either constructor fills m_ParametersArr
' once, through SelectParameters for a select condition or through the mirror's path lookup, and
' nothing here refreshes it afterwards. m_nPosition is a cursor shared by First and NextOf: -1
' means there is no current item, and the cursor only speeds up NextOf when the caller passes the
' item that was last returned.
Option Strict
Option Explicit


Imports ICS.Libraries.ProcessModel
Imports MIDETRA.DTM.FDT.Runtime
Imports MIDETRA.DTM.Model.DataModel

''' <summary>
''' Parameterlist implementation. Realize the IRTParameterList interface.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class CDtmParameterList : Implements FDT.Runtime.IRTParameterList

    ''' <summary>
    ''' The path that selects every parameter; an empty path is treated the same way and rewritten
    ''' to this value.
    ''' </summary>
    Public Const FDT_PARAM_PATH As String = "FDT"

    Private m_ParametersArr As ArrayList
    Private m_DtmServer As CDtmServer
    Private m_DtmMirror As CDtmMirror
    Private m_nPosition As Int32

    ''' <summary>
    ''' Chooses the selection from the path. The compare, status and semantic keys map to mirror
    ''' conditions, "FDT" or an empty path takes all parameters, and any other path goes to the
    ''' mirror's GetParameters unchanged. Only ONLINE_COMPARE limits the result to readable
    ''' parameters.
    ''' </summary>
    Public Sub New(ByVal aParameterPath As String, ByVal aDtmServer As CDtmServer)
        '-------------------------------------------------------------------------
        '-------------------------------------------------------------------------
        'initialize members set by constructor
        m_DtmServer = aDtmServer
        m_DtmMirror = aDtmServer.DtmMirror
        'end of initialize members set by constructor
        '-------------------------------------------------------------------------

        Dim bReadOnline As Boolean = False
        Dim selectCondition As ICS.Libraries.ProcessModel.IProcessObjectSelectCondition = Nothing
        Select Case aParameterPath
            Case "OFFLINE_COMPARE"
                selectCondition = m_DtmMirror.GetCompareCondition(CParameter.eCompare.CompareWithOffline)
            Case "ONLINE_COMPARE"
                selectCondition = m_DtmMirror.GetCompareCondition(CParameter.eCompare.CompareWithOnline)
                bReadOnline = True
            Case "DEVICE_STATUS"
                selectCondition = CParameter.GetStateCondition("D", String.Empty)
            ' SINGLE_INSTANCE_DATA and SINGLE_DEVICE_DATA use the same semantic condition, so both
            ' select the same parameters.
            Case "SINGLE_INSTANCE_DATA"
                selectCondition = CParameter.GetSemanticCondition()
            Case "SINGLE_DEVICE_DATA"
                selectCondition = CParameter.GetSemanticCondition()
            Case FDT_PARAM_PATH, String.Empty
                aParameterPath = FDT_PARAM_PATH
                selectCondition = CParameterSelectState.All
        End Select
        If Not (selectCondition Is Nothing) Then
            SelectParameters(selectCondition, bReadOnline)
        Else
            m_ParametersArr = m_DtmMirror.GetParameters(aParameterPath)
        End If

        ' The cursor starts unset, so the first NextOf locates its argument with IndexOf.
        m_nPosition = -1
    End Sub 'new

    ''' <summary>
    ''' Selects the named parameters through the same SelectParameters path, without the
    ''' readable-only restriction.
    ''' </summary>
    Public Sub New(ByVal aParameterNames As String(), ByVal aDtmServer As CDtmServer)
        '-------------------------------------------------------------------------
        '-------------------------------------------------------------------------
        'initialize members set by constructor
        m_DtmServer = aDtmServer
        m_DtmMirror = aDtmServer.DtmMirror
        'end of initialize members set by constructor
        '-------------------------------------------------------------------------

        Dim selectCondition As New ICS.Libraries.ProcessModel.CProcessSelectFromNames(aParameterNames)
        SelectParameters(selectCondition, False)

        m_nPosition = -1
    End Sub 'new


    ''' <summary>
    ''' Finds a parameter by Name, starting from the index of the previous hit and wrapping round to
    ''' the start, so lookups made in list order each need only a short scan. The Static index
    ''' belongs to this instance and persists across calls. For example, with [A, B, C] and the last
    ''' hit at 2, looking up B checks index 2, then 0 and 1, and finds B at 1. A miss resets the
    ''' index to 0 and returns Nothing.
    ''' </summary>
    Private Function GetParameter(ByVal aName As String) As CDtmParameter
        '-----------------------------------------------------------------------
        'get index of current parameter
        Static lnCurrentIndex As Integer = 0


        '-----------------------------------------------------------------------
        'try to locate parameter starting from current index
        For i As Integer = lnCurrentIndex To m_ParametersArr.Count - 1
            Dim lParameter As CDtmParameter = CType(m_ParametersArr.Item(i), CDtmParameter)
            If lParameter.Name = aName Then
                '-----------------------------------------------------------------------
                'found item. Save current index for next call and return item
                lnCurrentIndex = i
                Return lParameter
            End If

        Next i

        '-----------------------------------------------------------------------
        'not found, try to locate starting at 0 up to current index
        Dim nMax As Integer = lnCurrentIndex - 1
        ' Keeps the wrap-around range inside the list.
        If nMax > m_ParametersArr.Count - 1 Then nMax = m_ParametersArr.Count - 1
        For i As Integer = 0 To nMax
            Dim lParameter As CDtmParameter = CType(m_ParametersArr.Item(i), CDtmParameter)
            If lParameter.Name = aName Then
                lnCurrentIndex = i
                Return lParameter
            End If

        Next i

        '-----------------------------------------------------------------------
        'not found, initialize current index
        '-----------------------------------------------------------------------
        lnCurrentIndex = 0
        Return Nothing
    End Function 'GetParameter

    ''' <summary>
    ''' Replaces the list with the tags that match the condition, keeping only those that are a
    ''' CDtmParameter. bOnline switches to the mirror's readable-parameter selection.
    ''' </summary>
    Private Sub SelectParameters(ByVal aCondition As ICS.Libraries.ProcessModel.IProcessObjectSelectCondition, ByVal bOnline As Boolean)
        m_ParametersArr = New ArrayList

        Dim lTags As CProcessTagList
        If bOnline Then
            lTags = m_DtmMirror.SelectReadableParameters(aCondition)
        Else 'offline
            lTags = m_DtmMirror.SelectParameters(aCondition)
        End If 'bOnline

        For i As Int32 = 0 To lTags.Count - 1
            Dim lpt As CProcessTag = lTags.Item(i)
            If TypeOf (lpt) Is CDtmParameter Then
                m_ParametersArr.Add(DirectCast(lpt, CDtmParameter))
            End If 'is a parameter  
        Next i 'over all tags
    End Sub 'SelectParameters

#Region "IRTParameterList interface members"
    Public ReadOnly Property DtmServer() As CDtmServer
        Get
            Return m_DtmServer
        End Get
    End Property 'DtmServer

    Public ReadOnly Property ParameterNames() As String() Implements FDT.Runtime.IRTParameterList.ParameterNames
        Get
            ' For an empty list this declares lNames(-1), which is a zero-length array. The names
            ' returned are FullName values, while Lookup matches on Name.
            Dim lNames(m_ParametersArr.Count - 1) As String
            For i As Int32 = 0 To m_ParametersArr.Count - 1
                Dim lParameter As CDtmParameter = CType(m_ParametersArr.Item(i), CDtmParameter)
                lNames(i) = lParameter.FullName
            Next i
            Return lNames
        End Get
    End Property 'ParameterNames

    ''' <summary>
    ''' Returns the first item only when its runtime type is exactly CDtmParameter, so an item of a
    ''' derived type also counts as no first item. In every failing case the cursor is reset to -1.
    ''' </summary>
    Public Function First() As FDT.Runtime.IRTParameter Implements FDT.Runtime.IRTParameterList.First
        If m_ParametersArr.Count > 0 Then
            Dim pObj As Object = m_ParametersArr(0)
            If Not pObj Is Nothing Then
                ' Assume that we find parameter-objects only in this list
                If pObj.GetType.Equals(GetType(CDtmParameter)) Then
                    m_nPosition = 0
                    Return CType(pObj, CDtmParameter)
                End If
            End If
        End If
        m_nPosition = -1
        Return Nothing

    End Function 'First

    ''' <summary>
    ''' The lists here are flat: a non-directory has no children, and a directory raises
    ''' NotImplementedException.
    ''' </summary>
    Public Function FirstChildOf(ByVal aCurrent As FDT.Runtime.IRTParameter) As FDT.Runtime.IRTParameter Implements FDT.Runtime.IRTParameterList.FirstChildOf

        If aCurrent.IsDirectory Then
            Throw New NotImplementedException(System.Reflection.MethodBase.GetCurrentMethod.ToString())
        Else
            '-- this would mean acurrent is not a directory/we dont have any subtree's
            '-- in parameter databases at the moment.
            Return Nothing
        End If

    End Function 'FirstChildOf

    ''' <summary>
    ''' Strips one leading slash, so "/Foo" and "Foo" find the same parameter.
    ''' </summary>
    Function Lookup(ByVal aFullName As String) As FDT.Runtime.IRTParameter Implements FDT.Runtime.IRTParameterList.Lookup
        '-----------------------------------------------------------------------
        'parameter name should be relative, i.e. not start with a /. 
        'remove it if present
        If aFullName.StartsWith("/") Then
            aFullName = aFullName.Remove(0, 1)
        End If

        Return GetParameter(aFullName)
    End Function 'Lookup

    ''' <summary>
    ''' If aCurrent is the very object at the cursor, the next index is taken directly; otherwise
    ''' IndexOf locates aCurrent. For example, with the cursor at 2 and aCurrent at index 2, the
    ''' method returns index 3 and moves the cursor to 3. An aCurrent that is not in the list, or
    ''' that is the last item, returns Nothing and clears the cursor.
    ''' </summary>
    Public Function NextOf(ByVal aCurrent As FDT.Runtime.IRTParameter) As FDT.Runtime.IRTParameter Implements FDT.Runtime.IRTParameterList.NextOf
        Dim nNextPos As Int32 = -1

        If m_nPosition >= 0 AndAlso m_nPosition < m_ParametersArr.Count Then
            If m_ParametersArr.Item(m_nPosition) Is aCurrent Then
                nNextPos = m_nPosition + 1
            Else
                nNextPos = m_ParametersArr.IndexOf(aCurrent)
                If (nNextPos >= 0) Then nNextPos += 1
            End If
        Else
            nNextPos = m_ParametersArr.IndexOf(aCurrent)
            If (nNextPos >= 0) Then nNextPos += 1
        End If

        ' The And operator evaluates both sides, but neither side indexes the list, so this check
        ' cannot fail on its own.
        If nNextPos >= 0 And nNextPos < m_ParametersArr.Count Then
            Dim pObj As Object = m_ParametersArr(nNextPos)
            If Not pObj Is Nothing Then
                ' Assume that we find parameter-objects only in this list
                Dim pFBParameter As CDtmParameter = CType(pObj, CDtmParameter)
                m_nPosition = nNextPos
                Return pFBParameter
            End If
        End If

        m_nPosition = -1
        Return Nothing
    End Function 'NextOf

#End Region 'IRTParameterList interface members

End Class 'CDtmParameterList
