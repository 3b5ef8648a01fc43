' Stand-in for the outside assembly MIDETRA.DTM.Model.DataModel: the application environment of the data model.
Namespace MIDETRA.DTM.Model.DataModel

    ''' <summary>
    ''' Severity of a trace message of the data model.
    ''' </summary>
    Public Enum TSeverity
        [ERROR]
        WARNING
        DEBUG
        HIGHLIGHT
    End Enum

    ''' <summary>
    ''' Communication server handed to a cloned environment.
    ''' </summary>
    Public Interface ICommunication
    End Interface

    ''' <summary>
    ''' Database of the model base, handed to a cloned environment.
    ''' </summary>
    Public Interface IDatabaseProvider
        Function GetThisVersionTable() As CTrovisVersionTable
    End Interface

    ''' <summary>
    ''' Host services of the data model: configuration, messages, tracing, event log and
    ''' property stores. A host derives from it and overrides what it provides.
    ''' </summary>
    Public MustInherit Class CAppEnvironment

        Public Sub New()
            MyBase.New()
        End Sub

        Protected Sub New(ByVal aEnvironment As CAppEnvironment, ByVal aComServer As ICommunication, ByVal aDatabaseProvider As IDatabaseProvider)
            MyBase.New()
        End Sub

        Public MustOverride Function Clone(ByVal aComServer As ICommunication, ByVal aDatabaseProvider As IDatabaseProvider) As CAppEnvironment

        Public Overridable Function CreateEventLog() As Global.ICS.Libraries.EventLog.IEventLog
            Throw New NotImplementedException()
        End Function

        Public Overridable ReadOnly Property MainAssembly() As System.Reflection.Assembly
            Get
                Throw New NotImplementedException()
            End Get
        End Property

        Public Overridable ReadOnly Property AppPath() As String
            Get
                Throw New NotImplementedException()
            End Get
        End Property

        ''' <summary>
        ''' A host that keeps no configuration gives the default value.
        ''' </summary>
        Public Overridable Function GetConfigValue(ByVal aKey As String, ByVal aDefaultValue As Object) As Object
            Return aDefaultValue
        End Function

        Public Overridable Function ShowMessage(ByVal aMsgText As String, ByVal aTitle As String, ByVal aButtons As System.Windows.Forms.MessageBoxButtons, ByVal aIcon As System.Windows.Forms.MessageBoxIcon, ByVal aDefButton As System.Windows.Forms.MessageBoxDefaultButton) As System.Windows.Forms.DialogResult
            Throw New NotImplementedException()
        End Function

        Public Overridable Sub TraceMessage(ByVal a_strMessage As String, ByVal a_severity As TSeverity)
            Throw New NotImplementedException()
        End Sub

        Public Overridable Function GetPropertyStore(ByVal a_strName As String, ByVal a_bPersistent As Boolean) As Global.MIDETRA.DTM.Model.PrivateFunctions.IPropertyStore
            Throw New NotImplementedException()
        End Function

        Public Overridable ReadOnly Property PrivateDialogEnabled() As Boolean
            Get
                Throw New NotImplementedException()
            End Get
        End Property

        Public Overridable ReadOnly Property AppropriateGuiLabel() As String
            Get
                Throw New NotImplementedException()
            End Get
        End Property

        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        End Sub

    End Class

End Namespace
