' Stand-in for the HART protocol plug-in (MidetraDtmFdtComm_HART): its protocol factory, protocol object and command frames.
Imports MIDETRA.DTM.FDT.Runtime
Imports MIDETRA.DTM.FDT.Runtime.Comm
Imports MIDETRA.DTM.Model.CommunicationModel

Namespace MIDETRA.DTM.DeviceDTM.Business

    ''' <summary>
    ''' The factory that CDtmDefaultProtocolFactory creates for the HART bus category.
    ''' </summary>
    Public Class CHartProtocolFactory
        Inherits CDtmProtocolFactory

        ''' <summary>
        ''' The plug-in adds no database creators to the model base.
        ''' </summary>
        Public Overrides Function GetDatabaseCreators() As Model.DataServer.CTrovisModelBase.TCreators
            Return Nothing
        End Function

        Public Overrides Function CreateDataModelObject(ByVal aRTContext As CRTContext) As CDtmDataModel
            Throw New NotImplementedException()
        End Function

        Public Overrides Function CreateCommProtocolObject(ByVal aProtocolRevision As String) As CRTCommProtocol
            Return New CHartCommProtocol(aProtocolRevision)
        End Function

        Public Overrides Function CreateCommandObject(ByVal aCommand As CCommand, ByVal bDownload As Boolean, ByVal aRTContext As CRTContext, ByVal aSuspendedCommandList As CCommandList) As CDtmCommand
            Return New CHartCommand(aCommand, bDownload, aRTContext, aSuspendedCommandList)
        End Function

    End Class

    ''' <summary>
    ''' The HART protocol object of a protocol revision.
    ''' </summary>
    Public Class CHartCommProtocol
        Inherits CRTCommProtocol

        Public Sub New(ByVal aProtocolRevision As String)
            ProtocolRevision = aProtocolRevision
        End Sub

        Public ReadOnly Property ProtocolRevision As String

    End Class

    ''' <summary>
    ''' A command in a plain frame: request = polling address, command number, request data;
    ''' response = address, command number, status (the device's response code), response data.
    ''' Status 0 is success, 32 busy, any other a device error.
    ''' </summary>
    Public Class CHartCommand
        Inherits CDtmCommand

        Public Const StatusBusy As Byte = 32

        Public Sub New(ByVal aCommand As CCommand, ByVal bDownload As Boolean, ByVal aRTContext As CRTContext, ByVal aSuspendedCommandList As CCommandList)
            MyBase.New(aCommand, bDownload, aRTContext, aSuspendedCommandList)
        End Sub

        ''' <summary>
        ''' The device's polling address (the data model's DeviceAddress).
        ''' </summary>
        Private ReadOnly Property PollingAddress As Byte
            Get
                Return CByte(m_RtContext.DataModel.DeviceData(IRTDataModel.RTDeviceDataKey.DeviceAddress))
            End Get
        End Property

        ''' <summary>
        ''' Status 0 has no text; any other code the dictionary text of its CCommErrorTable key.
        ''' </summary>
        Protected Overrides Function CreateCmdStatusFromErrorCode(ByVal aCommError As Integer) As CCommandStatus
            Return New CCommErrorCommandStatus(aCommError, If(aCommError = 0, String.Empty, GetCommErrorText(aCommError)))
        End Function

        Protected Overrides Function BuildRequestPacket(ByVal aRequestObj As CRTCommPacket, ByVal aDownload As Boolean) As Boolean
            Dim lData As CRTByteStream = Nothing
            If Not WriteCommandRequestsToStream(lData, aDownload, aDownload) Then Return False
            Dim lFrame As New CRTByteStream
            lFrame.WriteUI1(PollingAddress, False)
            lFrame.WriteUI1(CByte(m_Command.Address), False)
            lFrame.WriteBytes(lData.Bytes, lData.Size)
            aRequestObj.Data = lFrame.Bytes
            Return True
        End Function

        ''' <summary>
        ''' An answer of another address or command is refused. The status becomes the command's
        ''' response code and status; from the status on, the frame is the command's response
        ''' (its first response item is the response code). True when the status is 0.
        ''' </summary>
        Protected Overrides Function EvaluateResponsePacket(ByVal aResponseObj As CRTCommPacket, ByVal aDownload As Boolean) As Boolean
            Dim lFrame As New CRTByteStream(aResponseObj.Data)
            If lFrame.ReadUI1(False) <> PollingAddress OrElse lFrame.ReadUI1(False) <> CByte(m_Command.Address) Then Return False
            Dim lData As New CRTByteStream(lFrame.ReadBytes(lFrame.Size - lFrame.Position))
            Dim lnStatus As Byte = lData.Bytes(0)
            Dim lClass As ICS.Libraries.ProcessModel.CProcessTagErrorCode.eClass = ICS.Libraries.ProcessModel.CProcessTagErrorCode.eClass.eDeviceError
            If lnStatus = 0 Then lClass = ICS.Libraries.ProcessModel.CProcessTagErrorCode.eClass.eSucceeded
            If lnStatus = StatusBusy Then lClass = ICS.Libraries.ProcessModel.CProcessTagErrorCode.eClass.eBusy
            m_Command.ResponseCode = New ICS.Libraries.ProcessModel.CProcessTagErrorCode(lnStatus, lClass, String.Empty)
            m_Command.Status = CreateCmdStatusFromErrorCode(lnStatus)
            Return EvaluateCommandResponsesFromStream(lData, aDownload, False) AndAlso lnStatus = 0
        End Function

        ''' <summary>
        ''' A HART date: day, month, year - 1900, one byte each.
        ''' </summary>
        Protected Overrides Sub WriteDateToStream(ByVal aStream As CRTByteStream, ByVal aDate As Date)
            aStream.WriteUI1(CByte(aDate.Day), False)
            aStream.WriteUI1(CByte(aDate.Month), False)
            aStream.WriteUI1(CByte(aDate.Year - 1900), False)
        End Sub

        Protected Overrides Function ReadDateFromStream(ByVal aStream As CRTByteStream) As Date
            Dim lnDay As Byte = aStream.ReadUI1(False)
            Dim lnMonth As Byte = aStream.ReadUI1(False)
            Return New Date(1900 + aStream.ReadUI1(False), lnMonth, lnDay)
        End Function

    End Class

End Namespace
