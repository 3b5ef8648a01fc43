' Stand-in for the outside assembly MIDETRA.DTM.Model.PrivateFunctions: function dependencies, property stores and the assembly loader.
Namespace MIDETRA.DTM.Model.PrivateFunctions

    ''' <summary>The dependency of a parameter or group on a private function.</summary>
    Public Interface IFunctionDepend
    End Interface

    Public Class CFunctionDepend
        Implements IFunctionDepend
    End Class

    ''' <summary>Receives a change notice that aOriginatorId sent to the listener aReceiverId.</summary>
    Public Delegate Sub DAsyncReceiver(ByVal aOriginatorId As String, ByVal aReceiverId As String, ByVal aMsg As String)

    ''' <summary>A named store of property data whose listeners hear the changes of the others.</summary>
    Public Interface IPropertyStore
        ReadOnly Property Data() As System.Collections.IDictionary
        Function AddListener(ByVal aReceiverId As String, ByVal aReceiver As DAsyncReceiver) As Boolean
        Sub RemoveListener(ByVal aReceiverId As String)
        Sub Notify(ByVal aOriginatorId As String, ByVal aMsg As String)
    End Interface

    Public Class CRemoteLoader

        ''' <summary>Resolves the assembly aFullName for the application in aAppPath.</summary>
        Public Shared Function AssemblyResolve(ByVal aAppPath As String, ByVal aFullName As String) As System.Reflection.Assembly
            Throw New NotImplementedException()
        End Function

    End Class

End Namespace
