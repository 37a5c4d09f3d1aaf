''' <summary>
''' Opens a window with an ImageViewer on the image file named by the first argument. The optional
''' second argument names the drawing tool (a Contour.ContourType, Rectangle by default).
''' </summary>
Module Example
    Sub Main(args As String())
        If args.Length < 1 Then
            Console.Error.WriteLine("usage: Example.exe IMAGE [TOOL]")
            Return
        End If
        Dim image As New VisionImage
        image.ReadFile(args(0))
        Dim viewer As New ImageViewer With {.Dock = DockStyle.Fill, .Image = image}
        If args.Length > 1 Then viewer.Tool = CType([Enum].Parse(GetType(Contour.ContourType), args(1), True), Contour.ContourType)
        Dim form As New Form With {.Text = args(0), .ClientSize = New Size(image.Width, image.Height)}
        form.Controls.Add(viewer)
        Application.Run(form)
    End Sub
End Module
