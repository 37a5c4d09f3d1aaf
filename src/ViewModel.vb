Imports PropertyTools

Namespace Vision
Public Class ViewModel
    Inherits Observable

    ''' <summary> The selected model. </summary>
    Private selectedObject As Object

    ''' <summary> Gets or sets the selected model. </summary>
    ''' <value> The selected. </value>
    Public Property Selected As Object
        Get
            Return Me.selectedObject
        End Get
        Set(value As Object)
            ' The name string must match this property's name exactly; otherwise the change
            ' notification reaches no binding and the screen keeps showing the old selection.
            SetValue(Of Object)(selectedObject, value, "Selected")
        End Set
    End Property

    ''' <summary> Selects the given visual. </summary>
    ''' <param name="visual"> The visual to select. </param>
    Public Sub [Select](visual As Windows.Media.Media3D.Visual3D)
        Me.Selected = visual
    End Sub

    ''' <summary> Initializes a new instance of the viewModel class. </summary>
    Public Sub New()
    End Sub
End Class
End Namespace
