''' <summary>
''' Checks that one dictionary holds ordinary values and raw byte arrays under string keys. Keys
''' keep the order they were added in. Raw bytes read back only for keys set with SetDataRawBytes.
''' After Remove, ContainsKey, TryGetValue and a second Remove all report False, and Clear empties
''' the dictionary.
''' </summary>
Public Class CustomDataDictionaryTests
    <Fact>
    Public Sub KeepsValuesAndRawBytesByKey()
        Dim data As New CustomDataDictionary
        data("a") = 1
        data.Add("b", "two")
        data.SetDataRawBytes("c", {1, 2, 3})
        Assert.Equal(1, data("a"))
        Assert.Equal(New Byte() {1, 2, 3}, data.GetDataRawBytes("c"))
        Assert.Null(data.GetDataRawBytes("b"))
        Assert.Equal({"a", "b", "c"}, data.Keys)
        Assert.Contains(Of Object)("two", data.Values)
        Dim value As Object = Nothing
        Assert.True(data.TryGetValue("b", value) AndAlso data.ContainsKey("b") AndAlso data.Remove("b"))
        Assert.Equal("two", value)
        Assert.False(data.ContainsKey("b") OrElse data.TryGetValue("b", value) OrElse data.Remove("b"))
        Assert.Null(data.GetDataRawBytes("b"))
        Assert.Equal(2, data.Count)
        data.Clear()
        Assert.Equal(0, data.Count)
    End Sub
End Class
