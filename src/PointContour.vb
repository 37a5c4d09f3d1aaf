' Represents a single point shape with X and Y coordinates, an extra value C that defaults to
' zero, and a marker symbol. Constructors build it from coordinates, from another point or from
' System.Drawing points. Move and MoveTo translate it. Shared mouse handlers let an ImageViewer
' create a point at a click and drag a selected one.
Imports System.Drawing

Namespace Vision
Public NotInheritable Class PointContour : Inherits Shape
    Public X As Single
    Public Y As Single
    Public C As Single
    Public symbol As PointSymbolType = PointSymbolType.Cross
    Enum PointSymbolType
        Pixel
        Cross
        Positioning
    End Enum

#Region "Constructors"
    Public Sub New()
        X = 0.0F
        Y = 0.0F
        C = 0.0F
        symbol = PointSymbolType.Cross
    End Sub

    Public Sub New(x As Single, y As Single, Optional symbol As PointSymbolType = PointSymbolType.Cross)
        Me.X = x
        Me.Y = y
        Me.C = 0.0F
        Me.symbol = symbol
    End Sub

    Public Sub New(x As Single, y As Single, c As Single, Optional symbol As PointSymbolType = PointSymbolType.Cross)
        Me.X = x
        Me.Y = y
        Me.C = c
        Me.symbol = symbol
    End Sub

    ''' <summary>
    ''' Copies every field, so Clone returns a point that is independent of the original.
    ''' </summary>
    Public Sub New(Point As PointContour)
        X = Point.X
        Y = Point.Y
        C = Point.C
        symbol = Point.symbol
    End Sub

    ''' <summary>
    ''' The PointF and Point overloads leave symbol at its Cross initializer.
    ''' </summary>
    Public Sub New(Point As PointF)
        X = Point.X
        Y = Point.Y
        C = 0.0F
    End Sub

    Public Sub New(Point As Point)
        X = Point.X
        Y = Point.Y
        C = 0.0F
    End Sub
#End Region

    ''' <summary>
    ''' Changes only X and Y; C and symbol keep their values.
    ''' </summary>
    Public Sub Initialize(x As Single, y As Single)
        Me.X = x
        Me.Y = y
    End Sub

#Region "Graphic methods"
    Public Overrides Sub Move(dx As Single, dy As Single)
        Me.X += dx
        Me.Y += dy
    End Sub

    ''' <summary>
    ''' Despite the parameter names, dx and dy are absolute target coordinates here.
    ''' </summary>
    Public Overrides Sub MoveTo(dx As Single, dy As Single)
        Me.X = dx
        Me.Y = dy
    End Sub

    Public Overrides Function Clone() As Shape
        Return New PointContour(Me)
    End Function

    Public Overrides Function ToString() As String
        Return "Point"
    End Function

    Friend Shared Sub MouseDown(View As ImageViewer)
        If View.Image Is Nothing OrElse View.Image._image Is Nothing OrElse View.Panel1.ImgBuffer Is Nothing Then Exit Sub
        ' Converts the mouse position to image pixels as the image rectangle origin plus the mouse
        ' offset divided by zoom. With imgRect.X = 100, mouse X = 45 and zoom 2, CInt rounds 22.5
        ' to even, giving 22 and xx = 122.
        Dim xx As Integer = View.Panel1.imgRect.X + CInt(View.m_MousePos.X / View.Zoom)
        Dim yy As Integer = View.Panel1.imgRect.Y + CInt(View.m_MousePos.Y / View.Zoom)
        Dim point As New PointContour(xx, yy, PointContour.PointSymbolType.Cross)
        View.Roi.Add(point)
        ' Colours the entry at the end of the Roi list with the Roi default colour.
        View.Roi.Item(View.Roi.Count - 1).EditObj.color = View.Roi.DefaultColor
    End Sub

    Friend Shared Sub MouseMoveSelection(View As ImageViewer, i As Integer)
        ' The drag target is the label point plus the mouse offset, mapped through ToVisionImage
        ' into image coordinates before the point is moved there.
        Dim point As PointContour = View.Roi.ToVisionImage(New PointContour(View.LabelPoint.X + View.MouseOffset.X, View.LabelPoint.Y + View.MouseOffset.Y, PointContour.PointSymbolType.Cross))
        View.Roi.Item(i).Shape.MoveTo(point.X, point.Y)

        View.OnRoiChanged(Contour.ContoursChangedAction.Change)
    End Sub
#End Region
End Class
End Namespace
