Namespace KT_Viewer_PropertyTools
''' <summary>
''' The display names of the shapes, looked up by their index in the language table.
''' </summary>
Public NotInheritable Class Language
    Private Shared ReadOnly Table As New Dictionary(Of Integer, String) From {
        {606, "Freehand Line"},
        {626, "Freehand Region"},
        {658, "Line"}}

    Public Shared Function Literal(index As Integer) As String
        Dim text As String = Nothing
        If Table.TryGetValue(index, text) Then Return text
        Return index.ToString()
    End Function
End Class
End Namespace

Namespace Tools
''' <summary>
''' Symbols that prefix generated names.
''' </summary>
Friend NotInheritable Class Emoji
    Friend Const G As String = "◆"
    Friend Const RT As String = "▸"
End Class
End Namespace

Namespace Vision
Friend Module LanguageModule
    Friend ReadOnly Property AddRectangle As String = "Rectangle"

    ''' <summary>
    ''' The name of an image's default overlay layer, after its symbols.
    ''' </summary>
    Friend Const id As String = "Default"
End Module
End Namespace
