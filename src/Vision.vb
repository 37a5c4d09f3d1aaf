' Wraps drawable shapes for an image overlay. A Shape converts into a Roi, which holds a list of
' Contour wrappers. Each Contour classifies its shape once, when it is built, into a ContourType
' and an overlay DrawType, and stores both on the OverlayStructure it owns. It reads the shape
' back from that structure. The BackColor indexer samples an image under the contour, averaging
' the pixels of a temporary Roi for most shape kinds.
Imports Overlay


Namespace Vision
Public MustInherit Class Shape
	Public MustOverride Sub Move(dx As Single, dy As Single)
	Public MustOverride Sub MoveTo(dx As Single, dy As Single)
	Public MustOverride Function Clone() As Shape

	''' <summary>
	''' Each call builds a new single-contour Roi, and with it a new Contour and OverlayStructure.
	''' </summary>
	Public Function ConvertToRoi() As Roi
		Return New Roi(Me)
	End Function
End Class


Public NotInheritable Class Contour

    Public Enum ContourType
        Point
        Line
        Polyline
        Polygon
        Curve
        Rectangle
        RotatedRectangle
        Arc
        Arc1
        Oval
        Annulus
        FreehandRegion
        FreehandLine
    End Enum

    Public Enum ContoursChangedAction
        Add
        Remove
        Change
        Clear
    End Enum

	Public Property Color As Rgb32Value

	''' <summary>
	''' Used as contour(image). A point reads one pixel, and a line averages the pixels along its
	''' segment. Every other listed kind averages the pixels covered by its Roi. A shape matching no
	''' case yields black.
	''' </summary>
	Default Public ReadOnly Property BackColor(Image As VisionImage) As Rgb32Value
		Get
			Dim result As Rgb32Value

			Select Case True
				Case TypeOf Me.Shape Is PointContour
					result = Image.GetPixel(DirectCast(Me.Shape, PointContour)).Color
                Case TypeOf Me.Shape Is LineContour
                    result = Image.GetLinePixels(DirectCast(Me.Shape, LineContour)).Average
                Case TypeOf Me.Shape Is PolylineContour
                    result = Image.GetPixels(Me.Shape.ConvertToRoi()).Average
                Case TypeOf Me.Shape Is PolygonContour
                    result = Image.GetPixels(Me.Shape.ConvertToRoi()).Average
                Case TypeOf Me.Shape Is RectangleContour
                    result = Image.GetPixels(Me.Shape.ConvertToRoi()).Average
                Case TypeOf Me.Shape Is RotatedRectangleContour
                    result = Image.GetPixels(Me.Shape.ConvertToRoi()).Average
                Case TypeOf Me.Shape Is ArcContour
                    result = Image.GetPixels(Me.Shape.ConvertToRoi()).Average
                Case TypeOf Me.Shape Is Arc1Contour
                    result = Image.GetPixels(Me.Shape.ConvertToRoi()).Average
                Case TypeOf Me.Shape Is OvalContour
                    result = Image.GetPixels(Me.Shape.ConvertToRoi()).Average
                Case TypeOf Me.Shape Is AnnulusContour
                    result = Image.GetPixels(Me.Shape.ConvertToRoi()).Average
                Case TypeOf Me.Shape Is FreehandRegionContour
                    result = Image.GetPixels(Me.Shape.ConvertToRoi()).Average
                Case TypeOf Me.Shape Is FreehandLineContour
                    result = Image.GetPixels(Me.Shape.ConvertToRoi()).Average
                Case TypeOf Me.Shape Is CurveContour
                    result = Image.GetPixels(Me.Shape.ConvertToRoi()).Average
                Case Else
                    result = Rgb32Value.BlackColor
			End Select

			Return result
		End Get
	End Property

	Public Property IsExternal As Boolean

	''' <summary>
	''' Casts EditObj.obj on every read, so assigning a different object to EditObj.obj changes the
	''' result. A non-Shape object there makes DirectCast throw InvalidCastException.
	''' </summary>
	Public ReadOnly Property Shape As Shape
		Get
			Return DirectCast(EditObj.obj, Shape)
		End Get
    End Property

    Public ReadOnly Property Type As ContourType
		Get
			Return Me.TypeT
		End Get
    End Property

    ''' <summary>
    ''' Assigned only in the constructor. For a shape matching no case it keeps the enum default,
    ''' ContourType.Point, because Point is the zero member.
    ''' </summary>
    Private ReadOnly TypeT As ContourType

    Friend ReadOnly Property IsScope As Boolean
		Get
			' True once the overlay structure reports a positive PosNum.
			Return EditObj.PosNum > 0
		End Get
    End Property

    Public EditObj As OverlayStructure
    Friend IsEdit As Boolean
    Friend IsAdding As Boolean

    Public Sub New(shape As Shape)
        ' Color is set before the OverlayStructure is created so the overlay is built with the
        ' green default.
        Color = Rgb32Value.GreenColor
        EditObj = New OverlayStructure(Color)
        EditObj.obj = shape

        Select Case True
            Case TypeOf shape Is PointContour
                Me.TypeT = ContourType.Point
                EditObj.Type = DrawType.Point
            Case TypeOf shape Is LineContour
                Me.TypeT = ContourType.Line
                EditObj.Type = DrawType.Line
            Case TypeOf shape Is PolylineContour
                Me.TypeT = ContourType.Polyline
                EditObj.Type = DrawType.Polyline
            Case TypeOf shape Is PolygonContour
                Me.TypeT = ContourType.Polygon
                EditObj.Type = DrawType.Polygon
            Case TypeOf shape Is CurveContour
                Me.TypeT = ContourType.Curve
                EditObj.Type = DrawType.Curve
            Case TypeOf shape Is RectangleContour
                Me.TypeT = ContourType.Rectangle
                EditObj.Type = DrawType.Rectangle
            Case TypeOf shape Is RotatedRectangleContour
                Me.TypeT = ContourType.RotatedRectangle
                EditObj.Type = DrawType.RotatedRectangle
            Case TypeOf shape Is ArcContour
                Me.TypeT = ContourType.Arc
                EditObj.Type = DrawType.Arc
            Case TypeOf shape Is Arc1Contour
                Me.TypeT = ContourType.Arc1
                EditObj.Type = DrawType.Arc1
            Case TypeOf shape Is OvalContour
                Me.TypeT = ContourType.Oval
                EditObj.Type = DrawType.Oval
            Case TypeOf shape Is AnnulusContour
                Me.TypeT = ContourType.Annulus
                EditObj.Type = DrawType.Annulus
            ' The two freehand kinds reuse other draw types: a freehand region is drawn as Curve
            ' and a freehand line as Polyline. For these, Type and EditObj.Type name different
            ' kinds.
            Case TypeOf shape Is FreehandRegionContour
                Me.TypeT = ContourType.FreehandRegion
                EditObj.Type = DrawType.Curve
            Case TypeOf shape Is FreehandLineContour
                Me.TypeT = ContourType.FreehandLine
                EditObj.Type = DrawType.Polyline
            ' TypeT stays Point, and EditObj.Type keeps whatever value the OverlayStructure
            ' constructor gave it.
            Case Else
                Exit Select
		End Select
	End Sub
End Class

Public Class Roi

    Public obj As Shape
    Public Color As System.Drawing.Color

#Region "new"
    ''' <summary>
    ''' Friend-only empty Roi, with obj left Nothing until a caller fills Item.
    ''' </summary>
    Friend Sub New()
        Item = New List(Of Contour)
    End Sub

    ''' <summary>
    ''' obj is read back through the new contour's EditObj, so it refers to the same shape that was
    ''' passed in.
    ''' </summary>
    Public Sub New(shape As Shape)
        Item = New List(Of Contour)
        Item.Add(New Contour(shape))
        Me.obj = Item(0).Shape
    End Sub

    ''' <summary>
    ''' Copies only the list. Both Rois then share the same Contour objects, so editing one contour
    ''' shows in both. An empty source leaves obj Nothing.
    ''' </summary>
    Public Sub New(Roi As Roi)
        Item = New List(Of Contour)
        If Roi.Item.Count > 0 Then
            Item.AddRange(Roi.Item)
            Me.obj = Item(0).Shape
        End If
    End Sub
#End Region

    Friend Choose As Boolean
    Public Property Item As List(Of Contour)
    ''' <summary>
    ''' Delegates to Item, so it throws if Item has been set to Nothing.
    ''' </summary>
    Public ReadOnly Property Count As Integer
        Get
            Return Item.Count
        End Get
    End Property

End Class

End Namespace
