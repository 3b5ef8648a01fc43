' Stand-in for the outside assembly MIDETRA.DTM.Model.PrivateFunctions: function dependencies, property stores and the assembly loader.
Namespace MIDETRA.DTM.Model.PrivateFunctions

    ''' <summary>The dependency of a parameter or group on a private function.</summary>
    Public Interface IFunctionDepend
        ''' <summary>The private function depended on.</summary>
        ReadOnly Property FunctionName() As String
    End Interface

    Public Class CFunctionDepend
        Inherits MarshalByRefObject
        Implements IFunctionDepend

        Private ReadOnly m_strFunctionName As String

        Public Sub New(ByVal astrFunctionName As String)
            m_strFunctionName = astrFunctionName
        End Sub

        Public ReadOnly Property FunctionName() As String Implements IFunctionDepend.FunctionName
            Get
                Return m_strFunctionName
            End Get
        End Property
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
            For Each lAssembly As System.Reflection.Assembly In AppDomain.CurrentDomain.GetAssemblies()
                If lAssembly.FullName = aFullName Then Return lAssembly
            Next
            Dim lstrPath As String = System.IO.Path.Combine(aAppPath & "", New System.Reflection.AssemblyName(aFullName).Name & ".dll")
            If System.IO.File.Exists(lstrPath) Then Return System.Reflection.Assembly.LoadFrom(lstrPath)
            Return Nothing
        End Function

    End Class

End Namespace
