' Stand-in for the outside assembly MIDETRA.DTM.Remoting: the stub and proxy base classes, the connection point and the remoting service.
Namespace MIDETRA.DTM.Remoting

    ''' <summary>
    ''' Base of stubs and proxies: an object reached through remoting that stands for another one.
    ''' </summary>
    Public MustInherit Class CRemoteObject
        Inherits MarshalByRefObject

        ''' <summary>
        ''' The object this stub or proxy stands for.
        ''' </summary>
        Public MustOverride ReadOnly Property DispatchInterface() As Object

        ''' <summary>
        ''' Resolves aInterface to the object that implements aType behind it.
        ''' </summary>
        Public Shared Function GetSourceInterface(ByVal aInterface As Object, ByVal aType As System.Type) As Object
            ' A stub handed back by a GUI arrives here as the server's stub itself.
            If TypeOf aInterface Is CRemoteStub Then
                Dim lSource As Object = CType(aInterface, CRemoteStub).DispatchInterface
                If aType.IsInstanceOfType(lSource) Then Return lSource
            End If
            Return aInterface
        End Function

    End Class

    ''' <summary>
    ''' Server-side stub. Its creator table names, per requested interface type, the function that
    ''' wraps the matching sub-object in a stub of its own.
    ''' </summary>
    Public MustInherit Class CRemoteStub
        Inherits CRemoteObject

        ''' <summary>
        ''' Wraps a sub-object in a stub; the arguments arrive as strings.
        ''' </summary>
        Public Delegate Function DCreator(ByVal astrArgs() As String) As CRemoteStub

        ''' <summary>
        ''' One creator table entry: a requested interface type and its creator.
        ''' </summary>
        Public Class TItem
            Public Sub New(ByVal aType As System.Type, ByVal aCreator As DCreator)
                m_Type = aType
                m_Creator = aCreator
            End Sub

            Friend ReadOnly m_Type As System.Type
            Friend ReadOnly m_Creator As DCreator
        End Class

        ''' <summary>
        ''' A stub that does not override this offers no sub-objects.
        ''' </summary>
        Protected Overridable ReadOnly Property CreatorTable() As TItem()
            Get
                Return New TItem() {}
            End Get
        End Property

        ''' <summary>
        ''' The channel this stub is reached through.
        ''' </summary>
        Protected ReadOnly Property ChannelId() As String
            Get
                ' A stub handed out first is reached under its own object URI.
                If m_ChannelId Is Nothing Then m_ChannelId = System.Runtime.Remoting.RemotingServices.GetObjectUri(Me)
                Return m_ChannelId
            End Get
        End Property

        Private m_ChannelId As String

        ''' <summary>
        ''' The stub that the creator table makes from astrArgs for the sub-object of interface
        ''' aType, on this stub's channel; Nothing when the table has no entry for aType.
        ''' </summary>
        Public Function CreateStub(ByVal aType As System.Type, ByVal ParamArray astrArgs() As String) As CRemoteStub
            For Each lItem As TItem In CreatorTable
                If lItem.m_Type Is aType Then
                    Dim lStub As CRemoteStub = lItem.m_Creator(astrArgs)
                    If lStub IsNot Nothing Then lStub.m_ChannelId = ChannelId
                    Return lStub
                End If
            Next
            Return Nothing
        End Function

    End Class

    ''' <summary>
    ''' Proxy on a channel for an object that is reached through a stub.
    ''' </summary>
    Public MustInherit Class CRemoteProxy
        Inherits CRemoteObject

        Public Sub New(ByVal aChannelId As String)
            m_ChannelId = aChannelId
        End Sub

        Public Sub New(ByVal aCreator As CRemoteProxy)
            m_Creator = aCreator
        End Sub

        ''' <summary>
        ''' The remote interface type this proxy stands for.
        ''' </summary>
        Public MustOverride ReadOnly Property RemoteType() As System.Type

        ''' <summary>
        ''' Binds the proxy to aStub; a derived proxy refuses stubs it cannot use before calling
        ''' this.
        ''' </summary>
        Protected Overridable Function Attach(ByVal aStub As CRemoteStub) As Boolean
            m_Stub = aStub
            Return True
        End Function

        ''' <summary>
        ''' Builds the proxy from aStub through Attach; False when the stub is refused.
        ''' </summary>
        Public Function CreateFromStub(ByVal aStub As CRemoteStub) As Boolean
            If aStub Is Nothing Then Return False
            Return Attach(aStub)
        End Function

        Private m_ChannelId As String
        Private m_Creator As CRemoteProxy
        Private m_Stub As CRemoteStub

    End Class

    ''' <summary>
    ''' The object a remote client connects to first; it hands out the first stub.
    ''' </summary>
    Public Interface IRemoteConnectionPoint
        Function GetConnectionPoint() As CRemoteStub
    End Interface

    ''' <summary>
    ''' The process-wide remoting service.
    ''' </summary>
    Public NotInheritable Class CRemoteService
        Private Sub New()
        End Sub

        Private Shared s_bStarted As Boolean

        ''' <summary>
        ''' True once a connection point has started server remoting.
        ''' </summary>
        Public Shared ReadOnly Property Started() As Boolean
            Get
                Return s_bStarted
            End Get
        End Property

        Public Shared Sub startServerRemoting()
            s_bStarted = True
        End Sub
    End Class

    ''' <summary>
    ''' A hashtable handed out by reference: it wraps the given table, so changes reach it.
    ''' </summary>
    Public Class MarshaledHashtable
        Inherits MarshalByRefObject
        Implements System.Collections.IDictionary

        Private m_Table As System.Collections.Hashtable

        Public Sub New(ByVal aTable As System.Collections.Hashtable)
            m_Table = aTable
        End Sub

        Default Public Property Item(ByVal key As Object) As Object Implements System.Collections.IDictionary.Item
            Get
                Return m_Table(key)
            End Get
            Set(ByVal value As Object)
                m_Table(key) = value
            End Set
        End Property

        Public ReadOnly Property Keys As System.Collections.ICollection Implements System.Collections.IDictionary.Keys
            Get
                Return m_Table.Keys
            End Get
        End Property

        Public ReadOnly Property Values As System.Collections.ICollection Implements System.Collections.IDictionary.Values
            Get
                Return m_Table.Values
            End Get
        End Property

        Public ReadOnly Property IsReadOnly As Boolean Implements System.Collections.IDictionary.IsReadOnly
            Get
                Return m_Table.IsReadOnly
            End Get
        End Property

        Public ReadOnly Property IsFixedSize As Boolean Implements System.Collections.IDictionary.IsFixedSize
            Get
                Return m_Table.IsFixedSize
            End Get
        End Property

        Public ReadOnly Property Count As Integer Implements System.Collections.ICollection.Count
            Get
                Return m_Table.Count
            End Get
        End Property

        Public ReadOnly Property SyncRoot As Object Implements System.Collections.ICollection.SyncRoot
            Get
                Return m_Table.SyncRoot
            End Get
        End Property

        Public ReadOnly Property IsSynchronized As Boolean Implements System.Collections.ICollection.IsSynchronized
            Get
                Return m_Table.IsSynchronized
            End Get
        End Property

        Public Function Contains(ByVal key As Object) As Boolean Implements System.Collections.IDictionary.Contains
            Return m_Table.Contains(key)
        End Function

        Public Sub Add(ByVal key As Object, ByVal value As Object) Implements System.Collections.IDictionary.Add
            m_Table.Add(key, value)
        End Sub

        Public Sub Clear() Implements System.Collections.IDictionary.Clear
            m_Table.Clear()
        End Sub

        Public Function GetEnumerator() As System.Collections.IDictionaryEnumerator Implements System.Collections.IDictionary.GetEnumerator
            Return m_Table.GetEnumerator()
        End Function

        Public Sub Remove(ByVal key As Object) Implements System.Collections.IDictionary.Remove
            m_Table.Remove(key)
        End Sub

        Public Sub CopyTo(ByVal array As System.Array, ByVal index As Integer) Implements System.Collections.ICollection.CopyTo
            m_Table.CopyTo(array, index)
        End Sub

        Private Function IEnumerable_GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
            Return m_Table.GetEnumerator()
        End Function

    End Class

End Namespace
