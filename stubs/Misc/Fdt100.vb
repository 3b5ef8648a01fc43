' Stand-in for the outside assembly Jigfdt.Fdt100: the FDT 1.x frame and DTM interfaces that the code uses.
Namespace Jigfdt.Fdt100

    ''' <summary>
    ''' The frame application's container interface, handed to the DTM with its environment.
    ''' </summary>
    Public Interface IFdtContainer
        ''' <summary>
        ''' An error message of the DTM with the given system tag, for the frame's error log.
        ''' </summary>
        Sub OnErrorMessage(ByVal systemTag As String, ByVal errorMessage As String)
        ''' <summary>
        ''' The DTM with the given system tag asks the frame to save its data set; True when saved.
        ''' </summary>
        Function SaveRequest(ByVal systemTag As String) As Boolean
        ''' <summary>
        ''' The lock of the data set of the system tag, which one owner (a DTM instance of a frame
        ''' client) holds at a time: LockDataSet is True when the owner holds it now,
        ''' UnlockDataSet when it held it; DataSetLockOwner is Nothing while none holds it.
        ''' </summary>
        Function LockDataSet(ByVal systemTag As String, ByVal owner As Object) As Boolean
        Function UnlockDataSet(ByVal systemTag As String, ByVal owner As Object) As Boolean
        Function DataSetLockOwner(ByVal systemTag As String) As Object
        ''' <summary>
        ''' A question or message of the DTM for the user; the answer.
        ''' </summary>
        Function DisplayMessage(ByVal systemTag As String, ByVal text As String, ByVal buttons As System.Windows.Forms.MessageBoxButtons) As System.Windows.Forms.DialogResult
        Sub OnPrint(ByVal systemTag As String, ByVal functionCall As String)
        Function OpenActiveXControlRequest(ByVal systemTag As String, ByVal functionCall As String) As Boolean
        Function CloseActiveXControlRequest(ByVal invokeId As String) As Boolean
    End Interface

    ''' <summary>
    ''' The DTM as the frame application calls it.
    ''' </summary>
    Public Interface IDtm
        Function Environment(ByVal systemTag As String, ByVal container As IFdtContainer) As Boolean
        Function InitNew(ByVal deviceType As String) As Boolean
        Function SetLanguage(ByVal languageId As Integer) As Boolean
        Function ReleaseEnvironment() As Boolean
        ''' <summary>
        ''' Save and Load of the instance data set on the frame's property bag (the named values
        ''' the frame keeps with its project); Load takes the place of InitNew.
        ''' </summary>
        Function Save(ByVal propertyBag As System.Collections.IDictionary) As Boolean
        Function Load(ByVal propertyBag As System.Collections.IDictionary) As Boolean
        Function PrepareToDelete() As Boolean
        ''' <summary>
        ''' The frame's user, as XML: &lt;UserInformation userLevel="Engineer" administrator="false" oemService="false"/&gt;.
        ''' </summary>
        Function Config(ByVal userInformation As String) As Boolean
        ''' <summary>
        ''' The frame allows or forbids the DTM's own dialogs.
        ''' </summary>
        Function PrivateDialogEnabled(ByVal enabled As Boolean) As Boolean
        ''' <summary>
        ''' Hands the parent's communication channel to the DTM (Nothing: no channel); released again by ReleaseCommunication.
        ''' </summary>
        Function SetCommunication(ByVal communication As IFdtCommunication) As Boolean
        Function ReleaseCommunication() As Boolean
    End Interface

    ''' <summary>
    ''' The parent's communication channel handed to the DTM when communication is set.
    ''' </summary>
    Public Interface IFdtCommunication
        ''' <summary>
        ''' The protocols the channel supports, as XML.
        ''' </summary>
        Function GetSupportedProtocols() As String
        ''' <summary>
        ''' Takes a request frame for the device; the answer comes later through callback.OnTransactionResponse.
        ''' </summary>
        Function TransactionRequest(ByVal callback As IFdtCommunicationEvents, ByVal invokeId As String, ByVal data As Byte()) As Boolean
    End Interface

    ''' <summary>
    ''' The events through which the parent's channel reports back to the DTM.
    ''' </summary>
    Public Interface IFdtCommunicationEvents
        ''' <summary>
        ''' The device's answer to the request invokeId; Nothing when the device did not answer.
        ''' </summary>
        Sub OnTransactionResponse(ByVal invokeId As String, ByVal data As Byte())
        ''' <summary>
        ''' The channel's connection to the device was lost.
        ''' </summary>
        Sub OnAbort(ByVal communicationReference As String)
    End Interface

    ''' <summary>
    ''' Implemented by the DTM's user interface controls.
    ''' </summary>
    Public Interface IDtmActiveXControl
    End Interface

End Namespace
