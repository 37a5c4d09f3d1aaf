' Defines a straight-line region of interest, held as two endpoints with a derived angle and
' length, and the ImageViewer mouse handlers that create and edit it. Creation takes two presses.
' The first MouseDown adds a zero-length line at the pointer and sets the adding flags, MouseMove
' drags its end point, and the next MouseDown clears the flags. For existing lines, CheckEx
' records a start, end or body hit in EditObj.PosNum. MouseMoveSelection uses that value to
' replace one endpoint or move the whole line.
Imports System.ComponentModel
Imports System.Runtime.CompilerServices

Namespace Vision
#Region "Line Contour"
    Public NotInheritable Class LineContour : Inherits Shape
        ''' <summary>
        ''' Values stored in EditObj.PosNum: 1 is the start point, 2 the end point and 3 the body; 0
        ''' means no hit, so CheckEx changes nothing.
        ''' </summary>
        Enum PosType
            None
            ''' <summary>
            ''' Line Start Point
            ''' </summary>
            Start
            ''' <summary>
            ''' Line End Point
            ''' </summary>
            [End]
            ''' <summary>
            ''' Line Object
            ''' </summary>
            Line
        End Enum
#Region "Members"
        ''' <summary>
        ''' MouseMoveSelection replaces these fields with new PointContour objects while an endpoint
        ''' is dragged, so a reference held to Start or End can stop following the line.
        ''' </summary>
        Public Start, [End] As PointContour
#End Region

#Region "Constructor"
        Public Sub New()
            MyBase.New()
            Start = New PointContour()
            [End] = New PointContour()
            Start.X = 0
            Start.Y = 0
            [End].X = 0
            [End].Y = 0
        End Sub

        ''' <summary>
        ''' Copies only X and Y into fresh points, so passing the same PointContour for both ends,
        ''' as MouseDown does, still gives two independent endpoints.
        ''' </summary>
        Public Sub New(ByVal start As PointContour, ByVal [end] As PointContour)
            MyBase.New()
            Me.Start = New PointContour
            Me.End = New PointContour
            Me.Start.X = start.X
            Me.Start.Y = start.Y
            Me.End.X = [end].X
            Me.End.Y = [end].Y
        End Sub

        ''' <summary>
        ''' Copy used by Clone; again only X and Y of each endpoint are carried over into new
        ''' objects.
        ''' </summary>
        Public Sub New(ByVal Line As LineContour)
            MyBase.New()
            Me.Start = New PointContour
            Me.End = New PointContour
            Me.Start.X = Line.Start.X
            Me.Start.Y = Line.Start.Y
            Me.End.X = Line.End.X
            Me.End.Y = Line.End.Y
        End Sub
#End Region

#Region "Properties"
        ''' <summary>
        ''' Angle of the line
        ''' </summary>
        Public ReadOnly Property Angle() As Single
            Get
                ' The Y difference is taken as Start minus End, so an end point with a smaller Y
                ' than the start gives a positive angle; the result is in radians from -π to π.
                ' Example: Start (0,0) and End (10,-10) give Atan2(10, 10) = π/4.
                Return CSng(Math.Atan2(Start.Y - [End].Y, [End].X - Start.X))
            End Get
        End Property

        ''' <summary>
        ''' Length of the line
        ''' </summary>
        Public ReadOnly Property Length() As Single
            Get
                Return CSng(GetDistance(Start, [End]))
            End Get
        End Property

        ''' <summary>
        ''' 线 角度
        ''' </summary>
        Public ReadOnly Property Angle_A() As Double
            Get
                ' Angle in degrees; the example above gives 45.
                Return Angle * (180 / Math.PI)
            End Get
        End Property

#End Region
        ''' <summary>
        ''' Translates both endpoints by (dx, dy), keeping length and angle.
        ''' </summary>
        Public Overrides Sub Move(ByVal dx As Single, ByVal dy As Single)
            Start.X += dx
            Start.Y += dy
            [End].X += dx
            [End].Y += dy
        End Sub
        Public Overrides Sub MoveTo(ByVal dx As Single, ByVal dy As Single)
            ' End is updated first because it needs the old Start to keep the line's vector.
            ' Example: Start (5,5), End (15,8) and MoveTo(20,30) give End (30,33), then Start
            ' (20,30); updating Start first would leave End at (15,8).
            Me.End.X = dx + (Me.End.X - Me.Start.X)
            Me.End.Y = dy + (Me.End.Y - Me.Start.Y)
            Me.Start.X = dx
            Me.Start.Y = dy
        End Sub
        Public Overrides Function Clone() As Shape
            Return New LineContour(Me)
        End Function
        Public Overrides Function ToString() As String
            Return KT_Viewer_PropertyTools.Language.Literal(658)
        End Function
        Friend Shared Sub MouseDown(ByVal View As ImageViewer)
            If View.Image Is Nothing OrElse View.Image._image Is Nothing Then
                Return
            End If
            If View.Panel1.ImgBuffer Is Nothing Then
                Return
            End If
            ' A press while a line is being added is the second click: it finishes that line
            ' instead of starting another.
            If View.Roi.IsAdding Then
                View.Roi.Item(View.Roi.Count - 1).IsAdding = False
                View.Roi.IsAdding = False
                Return
            End If
            ' Pointer to image coordinates: divide by zoom, round with CInt and add the visible
            ' image origin.
            Dim x As Integer = View.Panel1.imgRect.X + CInt(View.m_MousePos.X / View.Zoom)
            Dim y As Integer = View.Panel1.imgRect.Y + CInt(View.m_MousePos.Y / View.Zoom)
            Dim pt As New PointContour(x, y, PointContour.PointSymbolType.Cross)
            Dim line As New LineContour(pt, pt)
            View.Roi.Add(line)
            View.Roi.Item(View.Roi.Count - 1).EditObj.color = View.Roi.DefaultColor
            View.Roi.Item(View.Roi.Count - 1).IsAdding = True
            View.Roi.IsAdding = True
        End Sub

        Friend Shared Sub MouseMove(ByVal View As ImageViewer)
            ' Sets the end point of the first adding item to View.MousePoint without
            ' ToVisionImage; if that item is not a line, nothing changes and the loop stops.
            For idx As Integer = 0 To View.Roi.Count - 1
                If View.Roi.Item(idx).IsAdding Then
                    If View.Roi.Item(idx).Type = Contour.ContourType.Line Then
                        Dim line As LineContour = CType(View.Roi.Item(idx).EditObj.obj, LineContour)
                        line.End.X = View.MousePoint.X
                        line.End.Y = View.MousePoint.Y
                        View.OnRoiChanged(Contour.ContoursChangedAction.Change)
                    End If
                    Exit For
                End If
            Next
        End Sub
        Friend Shared Sub MouseMoveSelection(ByVal View As ImageViewer, ByVal i As Integer)
            ' Relies on the PosNum that CheckEx stored for item i.
            Select Case View.Roi.Item(i).EditObj.PosNum
                Case PosType.Start
                    Dim Line As LineContour = CType(View.Roi.Item(i).EditObj.obj, LineContour)
                    ' Endpoint drags swap in a new PointContour from ToVisionImage at the pointer
                    ' plus MouseOffset.
                    Line.Start = View.Roi.ToVisionImage(New PointContour(View.LabelPoint.X + View.MouseOffset.X, View.LabelPoint.Y + View.MouseOffset.Y, PointContour.PointSymbolType.Cross))
                    View.OnRoiChanged(Contour.ContoursChangedAction.Change)
                Case PosType.End
                    Dim Line As LineContour = CType(View.Roi.Item(i).EditObj.obj, LineContour)
                    Line.End = View.Roi.ToVisionImage(New PointContour(View.LabelPoint.X + View.MouseOffset.X, View.LabelPoint.Y + View.MouseOffset.Y, PointContour.PointSymbolType.Cross))
                    View.OnRoiChanged(Contour.ContoursChangedAction.Change)
                Case PosType.Line
                    ' A body drag converts the offset pointer with the same zoom arithmetic as
                    ' MouseDown, then MoveTo puts Start there while End keeps its offset.
                    Dim _X As Integer = View.Panel1.imgRect.X + CInt((View.LabelPoint.X + View.MouseOffset.X) / View.Zoom)
                    Dim _Y As Integer = View.Panel1.imgRect.Y + CInt((View.LabelPoint.Y + View.MouseOffset.Y) / View.Zoom)
                    View.Roi.Item(i).Shape.MoveTo(_X, _Y)
                    View.OnRoiChanged(Contour.ContoursChangedAction.Change)
            End Select

        End Sub
        Friend Shared Function CheckEx(ByVal View As ImageViewer, ByVal i As Integer, ByVal Point As PointContour, ByRef OnRefresh As Boolean) As Boolean
            ' Colour, cursor and OnRefresh change only for a start, end or body hit; the return
            ' value is IsScope whatever the hit.
            View.Roi.Item(i).EditObj.PosNum = View.Roi.CheckDistance(i, Point)
            Select Case View.Roi.Item(i).EditObj.PosNum
                Case PosType.Start
                    ' The complementary colour of the current image is used when IsScope is set,
                    ' otherwise the Roi default.
                    If View.Roi.Item(i).IsScope = True Then
                        View.Roi.Item(i).EditObj.color = View.Roi.Item(i)(View.Image).ComplementaryColor
                    Else
                        View.Roi.Item(i).EditObj.color = View.Roi.DefaultColor
                    End If
                    View.Panel1.Cursor = Cursors.Cross
                    OnRefresh = True
                Case PosType.End
                    If View.Roi.Item(i).IsScope = True Then
                        View.Roi.Item(i).EditObj.color = View.Roi.Item(i)(View.Image).ComplementaryColor
                    Else
                        View.Roi.Item(i).EditObj.color = View.Roi.DefaultColor
                    End If
                    View.Panel1.Cursor = Cursors.Cross
                    OnRefresh = True
                Case PosType.Line
                    If View.Roi.Item(i).IsScope = True Then
                        View.Roi.Item(i).EditObj.color = View.Roi.Item(i)(View.Image).ComplementaryColor
                    Else
                        View.Roi.Item(i).EditObj.color = View.Roi.DefaultColor
                    End If
                    ' The body gets a move cursor and each endpoint a cross, matching what
                    ' MouseMoveSelection does with each hit.
                    View.Panel1.Cursor = Cursors.SizeAll
                    OnRefresh = True
            End Select
            Return View.Roi.Item(i).IsScope
        End Function
    End Class

#End Region
End Namespace
