Namespace Vision
    Public NotInheritable Class CustomDataDictionary
        Public Sub New()
        End Sub

        Public ReadOnly Property Count As Integer

        ''' <summary>
        ''' The setter discards the value, so Get returns Nothing for every key, even one just
        ''' assigned.
        ''' </summary>
        Default Public Property Item(key As String) As Object
            Get
                Return Nothing
            End Get
            Set(value As Object)
            End Set
        End Property

        ''' <summary>
        ''' Keys and Values are never assigned, so they stay Nothing, and Count stays 0.
        ''' </summary>
        Public ReadOnly Property Keys As System.Collections.Generic.ICollection(Of String)
        Public ReadOnly Property Values As System.Collections.Generic.ICollection(Of Object)

        Public Sub Add(key As String, value As Object)
        End Sub

        Public Sub Clear()
        End Sub

        Public Sub SetDataRawBytes(key As String, value As Byte())
        End Sub

        Public Overrides Function ToString() As String
            Return ""
        End Function

        Public Function ContainsKey(key As String) As Boolean
            Return False
        End Function

        Public Function Remove(key As String) As Boolean
            Return False
        End Function

        ''' <summary>
        ''' Returns Nothing even after SetDataRawBytes with the same key.
        ''' </summary>
        Public Function GetDataRawBytes(key As String) As Byte()
            Return Nothing
        End Function

        ''' <summary>
        ''' Always returns False and never assigns value, so callers keep whatever they passed in.
        ''' </summary>
        Public Function TryGetValue(key As String, ByRef value As Object) As Boolean
            Return False
        End Function
    End Class
End Namespace
