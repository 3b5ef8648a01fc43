' Stand-in for the outside assembly MIDETRA.DTM.FDT.Runtime: the DTM's side of the frame's container and of the parent communication channel.
Namespace MIDETRA.DTM.FDT.Runtime

    ''' <summary>
    ''' Passes the DTM's requests to the frame's container (Jigfdt.Fdt100.IFdtContainer).
    ''' </summary>
    Public Class CRTFdtContainerInterface

        Public Enum RTLogErrorsMode
            no_logging
            logging_and_evaluation_required
            MessageBox
        End Enum

        ''' <summary>
        ''' Invoke ids of the applications that were closed.
        ''' </summary>
        Public Class CRTTaskList
            Public ReadOnly Property Tasks As New System.Collections.Generic.List(Of String)()

            Public Sub AddTask(ByVal aInvokeId As String)
                Tasks.Add(aInvokeId)
            End Sub
        End Class

        Private ReadOnly m_RtContext As CRTContext
        Private m_FdtContainer As Jigfdt.Fdt100.IFdtContainer

        Public Sub New(ByVal aRTContext As CRTContext)
            m_RtContext = aRTContext
        End Sub

        ''' <summary>
        ''' The frame's container from IDtm.Environment; Nothing before.
        ''' </summary>
        Public ReadOnly Property FdtContainer As Jigfdt.Fdt100.IFdtContainer
            Get
                Return m_FdtContainer
            End Get
        End Property

        Friend Sub SetFdtContainer(ByVal aContainer As Jigfdt.Fdt100.IFdtContainer)
            m_FdtContainer = aContainer
        End Sub

        ''' <summary>
        ''' Passes an error text to the frame's container (its error log); without a container it is dropped.
        ''' </summary>
        Public Sub LogErrorMessage(ByVal aMessageText As String)
            If m_FdtContainer IsNot Nothing Then m_FdtContainer.OnErrorMessage(m_RtContext.SystemTag, aMessageText)
        End Sub

        Public Property LogErrorsMode As RTLogErrorsMode

        Public ReadOnly Property AppClosedTasks As New CRTTaskList()

        ''' <summary>
        ''' Asks the frame's container to save the data set; False without a container.
        ''' </summary>
        Public Function SaveRequest(ByVal aSystemTag As String) As Boolean
            If m_FdtContainer Is Nothing Then Return False
            Return m_FdtContainer.SaveRequest(aSystemTag)
        End Function

        Public Sub OnPrint(ByVal aSystemTag As String, ByVal aFunctionCall As String)
            m_FdtContainer.OnPrint(aSystemTag, aFunctionCall)
        End Sub

        Public Function OpenActiveXControlRequest(ByVal aSystemTag As String, ByVal aFunctionCall As String) As Boolean
            Return m_FdtContainer.OpenActiveXControlRequest(aSystemTag, aFunctionCall)
        End Function

        Public Function CloseActiveXControlRequest(ByVal aInvokeId As String) As Boolean
            Return m_FdtContainer.CloseActiveXControlRequest(aInvokeId)
        End Function

        ''' <summary>
        ''' The user interface of the invoke id has closed: the frame's container removes it; without a container nothing is told.
        ''' </summary>
        Public Sub OnApplicationClosed(ByVal aInvokeId As String)
            If m_FdtContainer IsNot Nothing Then m_FdtContainer.CloseActiveXControlRequest(aInvokeId)
        End Sub

    End Class

    ''' <summary>
    ''' Receives the answers of the parent communication channel (the communicator's CommunicationSink).
    ''' </summary>
    Public Class CRTFdtCommunicationInterface
        Implements Jigfdt.Fdt100.IFdtCommunicationEvents

        Private ReadOnly m_RtContext As CRTContext

        Public Sub New(ByVal aRTContext As CRTContext)
            m_RtContext = aRTContext
        End Sub

        ''' <summary>
        ''' The answer goes to the communicator; then the DTM's queued calls run.
        ''' </summary>
        Private Sub OnTransactionResponse(ByVal invokeId As String, ByVal data As Byte()) Implements Jigfdt.Fdt100.IFdtCommunicationEvents.OnTransactionResponse
            m_RtContext.Communicator.OnTransactionResponse(invokeId, data)
            m_RtContext.DtmInterface.InQueue.Run()
        End Sub

        Private Sub OnAbort(ByVal communicationReference As String) Implements Jigfdt.Fdt100.IFdtCommunicationEvents.OnAbort
            m_RtContext.DtmInterface.OnAbort(communicationReference)
            m_RtContext.DtmInterface.InQueue.Run()
        End Sub

    End Class

End Namespace
