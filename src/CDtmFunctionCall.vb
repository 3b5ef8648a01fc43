Imports System
Imports MIDETRA.DTM.FDT.Runtime
Imports MIDETRA.DTM.GUI.Interface.Remoting
Imports MIDETRA.DTM.Global.Tracing

#Region " Used for ChangeVerification "

''' <summary>
''' Function call to be used by the GUI component
''' to call functions in the FunctionMananger object.
''' 
''' </summary>
''' <remarks>
''' </remarks>
<System.Runtime.InteropServices.ComVisible(False)> Public Class CDtmFunctionCall : Implements IGUIFunctionCall

    Private m_FunctionCall As CRTFunctionCall = Nothing
    ''' <summary>
    ''' Holds the node id as an Object. Nothing means it has not been resolved yet, and NodeId
    ''' will look it up.
    ''' </summary>
    Private m_ExtraInfo As Object = Nothing
    Public Const CEmptyNode As Integer = -1 ' empty node Id means no node information attached
    Private m_FunctionMan As CRTFunctionMan = Nothing

    ''' <summary>
    ''' Initialise the Function with an XML function call string
    ''' </summary>
    ''' <param name="astrFunctionCall"></param>
    ''' <remarks>
    ''' The function call will be read for analysis. Since this
    ''' is an extended class, the ApplicationId will be taken from
    ''' the FunctionMan object for it contains the cached function
    ''' info.
    ''' </remarks>
    Public Sub New(ByVal aRtContext As CRTContext, _
                   ByVal astrFunctionCall As String)
        m_FunctionMan = aRtContext.FunctionMan

        m_FunctionCall = New CRTFunctionCall
        ' When ReadXML fails, no application id is looked up.
        If m_FunctionCall.ReadXML(astrFunctionCall, aRtContext) Then
            ' Set also the application id in this case,
            ' if it is NOT valid, only for common methods.
            If m_FunctionCall.ApplicationID = CRTFunctionCall.RTFdtApplicationId.FdtNoApplication Then
                ' Only a call whose XML carried no application id gets one from the cached
                ' function info; an explicit id is kept.
                Dim oFunctionInfo As CRTDtmFunctions.CRTFunctionInfo = m_FunctionMan.DtmFunctions.GetCachedFunctionInfo(m_FunctionCall.FunctionId)
                If Not (oFunctionInfo Is Nothing) Then
                    m_FunctionCall.ApplicationID = oFunctionInfo.ApplicationId
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Initialise the Function call with the Function Id.
    ''' </summary>
    ''' <param name="aFunctionId"></param>
    ''' <remarks>
    ''' Used to create an IGUIFunctionCall to be issued to the
    ''' function call interface of the device DTM (e.g. the FunctionMan). 
    ''' Additional information to be attached is
    '''     - ApplicationId
    '''     - OperationPhase
    ''' These information will either be taken from the FunctionMan object
    ''' (to be precise: the CRTDtmFunctions object) or from its ActiveOperationPhase
    ''' property
    ''' </remarks>
    Public Sub New(ByVal aRtContext As CRTContext, _
                   ByVal aFunctionId As Integer, _
                   Optional ByVal aNodeId As Integer = CEmptyNode)

        m_FunctionMan = aRtContext.FunctionMan

        m_FunctionCall = New CRTFunctionCall()
        m_FunctionCall.FunctionId = aFunctionId
        m_FunctionCall.OperationPhase = m_FunctionMan.DtmFunctions.ActiveOperationPhase

        ' An unknown function id is only traced. The call is still built, but without an
        ' application id.
        Dim oFunctionInfo As CRTDtmFunctions.CRTFunctionInfo = m_FunctionMan.DtmFunctions.GetCachedFunctionInfo(aFunctionId)
        If oFunctionInfo Is Nothing Then
            aRtContext.Tracer.ReportMessage(String.Format("Unknown function ID: '{0,1}'. The function ID does not exist!", aFunctionId), ITracer.RTSeverity.FunctionalTrace)
        Else
            m_FunctionCall.ApplicationID = oFunctionInfo.ApplicationId
        End If

        ' set node information if there is any
        m_ExtraInfo = aNodeId
        ' m_ExtraInfo is always set here, to CEmptyNode when there is no node, so NodeId never
        ' queries the associated information for calls built this way. Only a real node is
        ' associated.
        If aNodeId <> CEmptyNode Then
            m_FunctionCall.AssociateInformation(m_FunctionMan, m_ExtraInfo)
        End If
    End Sub

#Region " IGUIFunctionCall Members "

    Public ReadOnly Property FunctionId() As Integer Implements IGUIFunctionCall.FunctionId
        Get
            Return m_FunctionCall.FunctionId
        End Get
    End Property

    Public ReadOnly Property NodeId() As Integer Implements IGUIFunctionCall.NodeId
        Get
            ' Resolved once and cached. When nothing is associated, the id becomes CEmptyNode.
            If m_ExtraInfo Is Nothing Then
                ' get the extra info from the associated info
                ' In the GUI, always an object (node object) is created. Therefore, the last object is set
                ' If no object was created, the last parameter must not be taken
                m_ExtraInfo = m_FunctionCall.GetAssociatedInformation(m_FunctionMan, True)
                If m_ExtraInfo Is Nothing Then
                    m_ExtraInfo = CEmptyNode
                End If
            End If
            ' Converting the stored object to Integer can fail when the associated information
            ' is not an integer; CEmptyNode is returned in that case.
            Try
                Return m_ExtraInfo
            Catch ex As Exception
                Return CEmptyNode
            End Try
        End Get
    End Property

    Public ReadOnly Property IsOnline() As Boolean Implements IGUIFunctionCall.IsOnline
        Get
            Return CRTFunctionCall.IsOnlineApplicationId(m_FunctionCall.ApplicationID)
        End Get
    End Property

    Public Function CreateXML(ByVal aRtContext As CRTContext) As String _
        Implements IGUIFunctionCall.CreateXML

        Return m_FunctionCall.CreateXML(aRtContext)

    End Function

    Public Sub ReleaseAssociatedInformation(ByVal aRtContext As CRTContext) _
        Implements IGUIFunctionCall.ReleaseAssociatedInformation

        ' NodeId may run the lazy lookup first. Clearing uses the FunctionMan of the passed
        ' context, not the one stored at construction.
        If NodeId <> CEmptyNode Then
            m_FunctionCall.AssociateInformation(aRtContext.FunctionMan, Nothing)
        End If

    End Sub
#End Region

End Class

#End Region
