Namespace Vision
    ''' <summary>
    ''' Wraps a private Dictionary of objects keyed by string, passing counts, lookups, edits and
    ''' key and value views straight through to it. Two helpers store and read byte arrays in that
    ''' same map, so bytes set by SetDataRawBytes also show up through Item, Keys, Values and
    ''' TryGetValue.
    ''' </summary>
    Public NotInheritable Class CustomDataDictionary
        Private ReadOnly store As New Dictionary(Of String, Object)

        Public Sub New()
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return store.Count
            End Get
        End Property

        Default Public Property Item(key As String) As Object
            Get
                ' Reading a key that is not present throws KeyNotFoundException, unlike
                ' GetDataRawBytes and TryGetValue, which report a missing key without throwing.
                Return store(key)
            End Get
            Set(value As Object)
                ' Assigning through the indexer adds a new key or overwrites an existing one,
                ' whereas Add throws ArgumentException for a key already present.
                store(key) = value
            End Set
        End Property

        Public ReadOnly Property Keys As System.Collections.Generic.ICollection(Of String)
            Get
                ' The dictionary's key collection is a live view, so later changes to the store
                ' show through it.
                Return store.Keys
            End Get
        End Property

        Public ReadOnly Property Values As System.Collections.Generic.ICollection(Of Object)
            Get
                Return store.Values
            End Get
        End Property

        Public Sub Add(key As String, value As Object)
            store.Add(key, value)
        End Sub

        Public Sub Clear()
            store.Clear()
        End Sub

        ''' <summary>
        ''' Stores the bytes under key, in place of any value kept there.
        ''' </summary>
        Public Sub SetDataRawBytes(key As String, value As Byte())
            store(key) = value
        End Sub

        Public Overrides Function ToString() As String
            Return ""
        End Function

        Public Function ContainsKey(key As String) As Boolean
            Return store.ContainsKey(key)
        End Function

        Public Function Remove(key As String) As Boolean
            Return store.Remove(key)
        End Function

        ''' <summary>
        ''' Returns the bytes stored under key, or Nothing when the key is missing or its value is
        ''' not a Byte().
        ''' </summary>
        Public Function GetDataRawBytes(key As String) As Byte()
            ' TryCast turns a value of any other type, such as a String, into Nothing, so a caller
            ' cannot tell it apart from a missing key.
            Return If(store.ContainsKey(key), TryCast(store(key), Byte()), Nothing)
        End Function

        Public Function TryGetValue(key As String, ByRef value As Object) As Boolean
            ' When the key is absent, value is set to Nothing and the result is False.
            Return store.TryGetValue(key, value)
        End Function
    End Class
End Namespace
