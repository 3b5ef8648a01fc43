' Supplies the DTM's container interface and function manager to the FDT runtime; the container
' interface only passes its runtime context to its base. The function manager registers two invoke
' functions that load and save DTM data through CRTDtmParamPersist, and it picks the ActiveX
' control type for functions that have a GUI. It also builds documentation XML. It finds the
' server whose mirror holds the function's print request, checks that the function is printable,
' and asks for confirmation for online functions of the main server. It then hands a
' CDtmDocParameterList and a volatile CDtmParameterList to CRTDtmDocumentation.
#Region "Imports"

Imports System
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Imports Jigfdt.Fdt100

Imports ICS.Libraries.VirtDB
Imports ICS.Libraries.EventLog
Imports ICS.Libraries.ProcessModel

Imports MIDETRA.DTM
Imports MIDETRA.DTM.GUI.Interface.Remoting
Imports MIDETRA.DTM.FDT.Runtime
Imports MIDETRA.DTM.Model.PrivateFunctions.Remoting
Imports MIDETRA.DTM.FDT.Runtime.CRTDtmFunctions

Imports MIDETRA.DTM.Model.CommunicationModel

#End Region

#Region "Namespace"

#End Region

#Region "Class CDtmFdtContainerInterface"

<ComVisibleAttribute(False)> _
Public Class CDtmFdtContainerInterface
    Inherits CRTFdtContainerInterface

#Region "Constructor"

    Public Sub New(ByVal aRTContext As CRTContext)
        MyBase.New(aRTContext)
    End Sub

#End Region  'Constructor

#Region "Public methods"

#End Region  'Public methods

End Class

#End Region

#Region "Class CDtmFmFunctionMan"

<ComVisibleAttribute(False)> _
Public Class CDtmFunctionMan
    Inherits CRTFunctionMan

#Region "Constructor"

    ''' <summary>
    ''' Registers the invoke functions during construction. RegisterInvokeFunctions is overridable,
    ''' so an override runs before any derived constructor body.
    ''' </summary>
    Public Sub New(ByVal aRTContext As CRTContext)
        MyBase.New(aRTContext)
        RegisterInvokeFunctions()
    End Sub

#End Region  'Constructor

#Region "Event methodes --------------------------------------------------"

    ''' <summary>
    ''' Maps the Boolean from CRTDtmParamPersist to an invoke result: True gives Processing and
    ''' False gives FinishWithError.
    ''' </summary>
    Private Function LoadDataFromFile(ByVal aInvokeID As String, ByVal aFuncInfo As CRTFunctionInfo) _
    As CRTFunctionMan.InvokeFunctionResult

        If CRTDtmParamPersist.LoadDataFromFile(Me.RTContext, "", True) Then
            Return CRTFunctionMan.InvokeFunctionResult.Processing
        Else
            Return CRTFunctionMan.InvokeFunctionResult.FinishWithError
        End If

    End Function  'LoadDataFromFile

    ''' <summary>
    ''' Same mapping as LoadDataFromFile, on the save path.
    ''' </summary>
    Private Function SaveDataToFile(ByVal aInvokeID As String, ByVal aFuncInfo As CRTFunctionInfo) _
    As CRTFunctionMan.InvokeFunctionResult

        If CRTDtmParamPersist.SaveDataToFile(Me.RTContext, "", True) Then
            Return CRTFunctionMan.InvokeFunctionResult.Processing
        Else
            Return CRTFunctionMan.InvokeFunctionResult.FinishWithError
        End If

    End Function  'SaveDataToFile

#End Region  'Event methodes ---------------------------------------------

#Region "Protected methods"

    ''' <summary>
    ''' These names are the keys under which the base class holds the two handlers.
    ''' </summary>
    Protected Overridable Sub RegisterInvokeFunctions()
        MyBase.RegisterInvokeFunction("LoadDataFromFile", AddressOf Me.LoadDataFromFile)
        MyBase.RegisterInvokeFunction("SaveDataToFile", AddressOf Me.SaveDataToFile)
    End Sub  'RegisterInvokeFunctions

#End Region 'Protected methods

#Region "Overridden Public methods"

    ''' <summary>
    ''' Returns a type only when the function info matches the call's FunctionId and has a GUI. It
    ''' then scans the types of the assembly that holds the DTM interface and returns the first one
    ''' that implements IDtmActiveXControl, or Nothing if none does.
    ''' </summary>
    Public Overrides Function GetActiveXControl(ByVal aFuncCall As CRTFunctionCall) As Type

        Dim lTypeList() As Type
        Dim lType       As Type

        Dim lFuncInfo As CRTDtmFunctions.CRTFunctionInfo = GetFunctionInfo(aFuncCall)

        If (lFuncInfo Is Nothing) OrElse (lFuncInfo.FunctionId <> aFuncCall.FunctionId) OrElse _
                Not lFuncInfo.HasGui Then

            Return Nothing

        End If

        lTypeList = RTContext.DtmInterface.GetType.Assembly.GetTypes

        For Each lType In lTypeList

            If Array.IndexOf(lType.GetInterfaces, GetType(IDtmActiveXControl)) <> -1 Then

                Return lType

            End If

        Next

        Return Nothing

    End Function 'GetActiveXControl

    Public Overrides Function GetDocumentationXML(ByVal aFuncCall As CRTFunctionCall) As String

        'this is needed as the mirror needed isn't the main mirror, but the mirror of
        'the sub server, that the function requested with aFuncCall belongs to

        Dim lDataModel       As CDtmDataModel
        Dim lMainServer      As CDtmServer
        Dim lPrintRequest    As CDtmPrintFunctionCall
        Dim lFuncInfo        As CRTFunctionInfo
        Dim lMainProcessServer As CDtmServer
        Dim lSubServers      As ICS.Libraries.ProcessModel.CProcessTransServer()
        Dim lSubServer       As CDtmServer

        lDataModel = CType(Me.RTContext.DataModel, CDtmDataModel)
        lMainProcessServer = lDataModel.GetDataServer(CProcessTransServer.MainServerId)

        lMainServer = lMainProcessServer

        'at first we have to find the correct function, it could be a sub-device
        'or belongs still to the main device (which is assumed)
        lPrintRequest = lMainServer.DtmMirror.GetGUIPrintRequest(aFuncCall.FunctionId)

        If lPrintRequest Is Nothing Then

            'if not found in the main server, we check all subservers
            lSubServers = lMainProcessServer.GetSubServers

            For Each lSubProcessServer As ICS.Libraries.ProcessModel.CProcessTransServer In lSubServers

                lSubServer = CType(lSubProcessServer, CDtmServer)
                lPrintRequest = lSubServer.DtmMirror.GetGUIPrintRequest(aFuncCall.FunctionId)

                If lPrintRequest IsNot Nothing Then
                    'ok got our server
                    lMainServer = lSubServer
                    ' The first sub server with a matching request wins, and its mirror is used
                    ' for the parameter list.
                    Exit For

                End If

            Next

        End If

        'get the function infos of the dd
        lFuncInfo = GetFunctionInfo(aFuncCall)

        ' A function that is not printable, or whose info does not match the call, yields an empty
        ' document.
        If (lFuncInfo Is Nothing) OrElse (lFuncInfo.FunctionId <> aFuncCall.FunctionId) OrElse _
                Not lFuncInfo.Printable Then

            Return String.Empty

        End If

        ' Online functions ask the user first, but only for the main server. Cancel, which is also
        ' the default button, yields an empty document.
        If CRTFunctionCall.IsOnlineApplicationId(lFuncInfo.ApplicationId) Then

            If lMainServer Is lMainProcessServer Then 'check only for main server, not for subservers

                If RTContext.DisplayMessage(lMainServer.DtmMirror.GetDictonaryText("Dtm.Dialog.PrintOutdatedOnlineParams"), _
                                            Nothing, _
                                            MessageBoxButtons.OKCancel, _
                                            MessageBoxIcon.Question, _
                                            MessageBoxDefaultButton.Button2, _
                                            Nothing, Nothing) = DialogResult.Cancel Then

                    Return String.Empty

                End If

            End If

        End If

        ' When no server has a print request, one is made from the call itself with PrintChilds
        ' on, so child groups are included.
        If lPrintRequest Is Nothing Then
            lPrintRequest = New CDtmPrintFunctionCall(aFuncCall)
            lPrintRequest.PrintChilds = True

        End If

        'take the function infos and get main mirror:
        Dim lParameterList As IRTParameterList = New CDtmDocParameterList(lPrintRequest, lMainServer.DtmMirror, RTContext.XmlHelpers)
        ' The volatile list is built for the same server whose mirror feeds the documentation
        ' list.
        Dim lVolatileParameterList As IRTParameterList = New CDtmParameterList(String.Empty, lMainServer)

        'now call the original function
        Return New CRTDtmDocumentation().CreateXML(RTContext, "DTMDoc", lParameterList, lVolatileParameterList)

    End Function 'GetDocumentationXML

#End Region 'Overridden Public methods

End Class

#End Region

#Region "Namespace end"

#End Region
