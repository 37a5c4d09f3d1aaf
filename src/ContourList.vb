' Keeps an ordered list of PointContour3D points for one owner object, which is either a
' PolylineContour3D or a CurveContour3D, and mirrors each change into that owner. Adding,
' inserting or replacing a point copies the owner's IsRoi, ShowPoint and ShowDirArrow settings
' onto it. It also puts the point in the owner's Children, subscribes the owner's
' PointChangedEventHandler to the point's PointChangedEvent, and calls the owner's Updata. Removal
' reverses this: the handler is detached and the point leaves Children before it leaves the list.
' Mutators pick the owner's type with Select Case True, so an owner of any other type gets no
' points stored.
Imports System.Collections
Imports System.Collections.Generic
Imports HelixToolkit.Wpf
Imports System.Windows.Media.Media3D
Namespace Vision
Public Class ContourList(Of T)
    Implements IEnumerable
    ''' <summary>
    ''' Backing store for the points. The mutators change it together with the owner's Children, and
    ''' Insert and the Item setter address both by the same index.
    ''' </summary>
    Dim alist As New List(Of PointContour3D)
    ''' <summary>
    ''' The owner, whose runtime type decides which branch every mutator takes.
    ''' </summary>
    Dim Obj As Object

    ''' <summary>
    ''' Starts empty and only stores the owner, so no Updata call happens here.
    ''' </summary>
    Sub New(ByVal Obj As Object)
        Me.Obj = Obj
    End Sub
    ''' <summary>
    ''' Same wiring as AddRange but with no length check, so an empty items array still reaches the
    ''' owner's Updata.
    ''' </summary>
    Sub New(ByVal Obj As Object, ByVal ParamArray items() As PointContour3D)

        Me.Obj = Obj

        Select Case True
            Case TypeOf Obj Is PolylineContour3D
                Dim o As PolylineContour3D = CType(Obj, PolylineContour3D)
                ' Each point shows like the owner's other points because it takes the owner's
                ' flags, with ShowPoint becoming Visible. Subscribing the owner's handler lets
                ' edits to the point reach the owner.
                For i As Integer = 0 To items.Length - 1
                    items(i).IsRoi = o.IsRoi
                    items(i).Visible = o.ShowPoint
                    items(i).ShowDirArrow = o.ShowDirArrow
                    o.Children.Add(items(i))
                    AddHandler items(i).PointChangedEvent, AddressOf o.PointChangedEventHandler
                Next
                ' Points enter the list only after they are in Children and subscribed, and Updata
                ' comes last, when both hold the full set.
                alist.AddRange(items)
                CType(Obj, PolylineContour3D).Updata()

            Case TypeOf Obj Is CurveContour3D
                Dim o As CurveContour3D = CType(Obj, CurveContour3D)
                For i As Integer = 0 To items.Length - 1
                    items(i).IsRoi = o.IsRoi
                    items(i).Visible = o.ShowPoint
                    items(i).ShowDirArrow = o.ShowDirArrow
                    o.Children.Add(items(i))
                    AddHandler items(i).PointChangedEvent, AddressOf o.PointChangedEventHandler

                Next
                alist.AddRange(items)
                CType(Obj, CurveContour3D).Updata()
        End Select

    End Sub

    Public Function Count() As Integer

        Return alist.Count

    End Function

    ''' <summary>
    ''' Appends one point with the same flag copying, Children entry and subscription as the
    ''' constructor. Adding the same point twice subscribes the handler twice.
    ''' </summary>
    Public Sub Add(ByVal item As PointContour3D)
        Select Case True
            Case TypeOf Obj Is PolylineContour3D
                Dim o As PolylineContour3D = CType(Obj, PolylineContour3D)
                item.IsRoi = o.IsRoi
                item.Visible = o.ShowPoint
                item.ShowDirArrow = o.ShowDirArrow
                CType(Obj, PolylineContour3D).Children.Add(item)
                AddHandler item.PointChangedEvent, AddressOf o.PointChangedEventHandler
                alist.Add(item)
                CType(Obj, PolylineContour3D).Updata()
            Case TypeOf Obj Is CurveContour3D
                Dim o As CurveContour3D = CType(Obj, CurveContour3D)
                item.IsRoi = o.IsRoi
                item.Visible = o.ShowPoint
                item.ShowDirArrow = o.ShowDirArrow
                CType(Obj, CurveContour3D).Children.Add(item)
                AddHandler item.PointChangedEvent, AddressOf o.PointChangedEventHandler
                alist.Add(item)
                CType(Obj, CurveContour3D).Updata()
        End Select
    End Sub
    Public Sub AddRange(ByVal ParamArray items() As PointContour3D)
        ' An empty call changes nothing and skips Updata as well.
        If items.Length > 0 Then

            Select Case True
                Case TypeOf Obj Is PolylineContour3D
                    Dim o As PolylineContour3D = CType(Obj, PolylineContour3D)
                    For i As Integer = 0 To items.Length - 1
                        items(i).IsRoi = o.IsRoi
                        items(i).Visible = o.ShowPoint
                        items(i).ShowDirArrow = o.ShowDirArrow
                        o.Children.Add(items(i))
                        AddHandler items(i).PointChangedEvent, AddressOf o.PointChangedEventHandler
                    Next
                    alist.AddRange(items)
                    CType(Obj, PolylineContour3D).Updata()

                Case TypeOf Obj Is CurveContour3D
                    Dim o As CurveContour3D = CType(Obj, CurveContour3D)
                    For i As Integer = 0 To items.Length - 1
                        items(i).IsRoi = o.IsRoi
                        items(i).Visible = o.ShowPoint
                        items(i).ShowDirArrow = o.ShowDirArrow
                        o.Children.Add(items(i))
                        AddHandler items(i).PointChangedEvent, AddressOf o.PointChangedEventHandler
                    Next
                    alist.AddRange(items)
                    CType(Obj, CurveContour3D).Updata()
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Empties the list and the owner's Points and Children, then detaches the owner's handler from
    ''' each former point.
    ''' </summary>
    Public Sub Clear()
        ' Snapshot taken first because the handlers are detached after the list is emptied, and
        ' this array keeps the point references for that loop.
        Dim old As PointContour3D() = alist.ToArray()
        For i As Integer = 0 To alist.Count - 1
            alist(i) = Nothing
        Next
        alist.Clear()

        Select Case True
            Case TypeOf Obj Is PolylineContour3D
                Dim o As PolylineContour3D = CType(Obj, PolylineContour3D)
                ' Both the owner's Points and its Children are emptied, so the owner keeps nothing
                ' of the old contour.
                o.Points.Clear()
                o.Children.Clear()
                For i As Integer = 0 To old.Length - 1
                    RemoveHandler old(i).PointChangedEvent, AddressOf o.PointChangedEventHandler
                Next
            Case TypeOf Obj Is CurveContour3D
                Dim o As CurveContour3D = CType(Obj, CurveContour3D)
                o.Points.Clear()
                o.Children.Clear()
                For i As Integer = 0 To old.Length - 1
                    RemoveHandler old(i).PointChangedEvent, AddressOf o.PointChangedEventHandler
                Next
        End Select
    End Sub

    ''' <summary>
    ''' The CopyTo overloads forward to List(Of T).CopyTo, which throws if the destination is too
    ''' short for the points copied.
    ''' </summary>
    Public Sub CopyTo(ByRef array() As PointContour3D)

        alist.CopyTo(array)

    End Sub

    Public Sub CopyTo(ByRef array() As PointContour3D, ByVal arrayIndex As Integer)

        alist.CopyTo(array, arrayIndex)

    End Sub

    Public Sub CopyTo(ByVal index As Integer, ByRef array() As PointContour3D, ByVal arrayIndex As Integer, ByVal count As Integer)

        alist.CopyTo(index, array, arrayIndex, count)

    End Sub
    Public Function Contains(ByVal item As PointContour3D) As Boolean

        Return alist.Contains(item)

    End Function

    ''' <summary>
    ''' Returns False if the point was not in the list, yet the handler removal, Children removal
    ''' and Updata still run. With an owner of another type it returns False without searching.
    ''' </summary>
    Public Function Remove(ByVal item As PointContour3D) As Boolean
        Dim index As Integer = alist.IndexOf(item)
        Dim retval As Boolean
        Select Case True
            Case TypeOf Obj Is PolylineContour3D
                Dim o As PolylineContour3D = CType(Obj, PolylineContour3D)
                RemoveHandler item.PointChangedEvent, AddressOf CType(Obj, PolylineContour3D).PointChangedEventHandler
                o.Children.Remove(item)
                retval = alist.Remove(item)
                CType(Obj, PolylineContour3D).Updata()
            Case TypeOf Obj Is CurveContour3D
                Dim o As CurveContour3D = CType(Obj, CurveContour3D)
                RemoveHandler item.PointChangedEvent, AddressOf CType(Obj, CurveContour3D).PointChangedEventHandler
                o.Children.Remove(item)
                retval = alist.Remove(item)
                CType(Obj, CurveContour3D).Updata()
        End Select
        Return retval
    End Function

    ''' <summary>
    ''' Detaching and Children removal read alist(index) before the slot is cleared and removed. An
    ''' index outside 0 to Count - 1 makes the list indexer throw.
    ''' </summary>
    Public Sub RemoveAt(ByVal index As Integer)

        Select Case True
            Case TypeOf Obj Is PolylineContour3D
                Dim o As PolylineContour3D = CType(Obj, PolylineContour3D)
                RemoveHandler alist(index).PointChangedEvent, AddressOf o.PointChangedEventHandler
                o.Children.Remove(alist(index))
                alist(index) = Nothing
                alist.RemoveAt(index)
                CType(Obj, PolylineContour3D).Updata()

            Case TypeOf Obj Is CurveContour3D
                Dim o As CurveContour3D = CType(Obj, CurveContour3D)
                RemoveHandler alist(index).PointChangedEvent, AddressOf o.PointChangedEventHandler
                o.Children.Remove(alist(index))
                alist(index) = Nothing
                alist.RemoveAt(index)
                CType(Obj, CurveContour3D).Updata()

        End Select

    End Sub

    ''' <summary>
    ''' Removes count points starting at index. For example, with 5 points, index 3 and count 2
    ''' remove points 3 and 4, while count 3 gives 3 + 3 = 6 &gt; 5 and throws before anything
    ''' changes.
    ''' </summary>
    Public Sub RemoveRange(ByVal index As Integer, ByVal count As Integer)

        ' An empty list is rejected whatever index and count are.
        If index < 0 OrElse alist.Count < 1 Then
            Throw New ArgumentException("Index is Input Error!")
        End If
        If index + count > alist.Count Then
            Throw New ArgumentException("Count is Input Error!")
        End If
        Select Case True
            Case TypeOf Obj Is PolylineContour3D
                Dim o As PolylineContour3D = CType(Obj, PolylineContour3D)
                ' The first pass detaches and unparents each point while the slots still hold it.
                ' The slots are cleared only in the second pass, then the range is dropped and
                ' Updata runs once.
                For i As Integer = index To index + count - 1
                    RemoveHandler alist(i).PointChangedEvent, AddressOf o.PointChangedEventHandler
                    o.Children.Remove(alist(i))
                Next
                For i As Integer = index To index + count - 1
                    alist(i) = Nothing
                Next
                alist.RemoveRange(index, count)
                CType(Obj, PolylineContour3D).Updata()
            Case TypeOf Obj Is CurveContour3D
                Dim o As CurveContour3D = CType(Obj, CurveContour3D)
                For i As Integer = index To index + count - 1
                    RemoveHandler alist(i).PointChangedEvent, AddressOf o.PointChangedEventHandler
                    o.Children.Remove(alist(i))
                Next
                For i As Integer = index To index + count - 1
                    alist(i) = Nothing
                Next
                alist.RemoveRange(index, count)
                CType(Obj, CurveContour3D).Updata()
        End Select
    End Sub

    Public Function IndexOf(ByVal item As PointContour3D) As Integer

        Return alist.IndexOf(item)

    End Function

    ''' <summary>
    ''' Index must lie in 0 to Count - 1, so a point can go before an existing one but not after the
    ''' last; Add covers appending.
    ''' </summary>
    Public Sub Insert(ByVal index As Integer, ByVal item As PointContour3D)

        If index < 0 Then
            Throw New ArgumentException("Index is Input Error!")
        End If

        If index >= alist.Count Then
            Throw New ArgumentException("Index is Input Error!")
        End If
        Select Case True
            Case TypeOf Obj Is PolylineContour3D
                Dim o As PolylineContour3D = CType(Obj, PolylineContour3D)
                item.IsRoi = o.IsRoi
                item.Visible = o.ShowPoint
                item.ShowDirArrow = o.ShowDirArrow
                ' The owner's Children and this list are written at the same index, so they must
                ' stay aligned. The owner's KeyPoints is this list itself, which must not call
                ' itself again.
                If o.KeyPoints IsNot Me Then o.KeyPoints.Insert(index, item)
                o.Children.Insert(index, item)
                AddHandler item.PointChangedEvent, AddressOf o.PointChangedEventHandler
                ' Written at the same index as Children, shifting later points in both by one.
                alist.Insert(index, item)
                CType(Obj, PolylineContour3D).Updata()
            Case TypeOf Obj Is CurveContour3D
                Dim o As CurveContour3D = CType(Obj, CurveContour3D)
                item.IsRoi = o.IsRoi
                item.Visible = o.ShowPoint
                item.ShowDirArrow = o.ShowDirArrow
                If o.KeyPoints IsNot Me Then o.KeyPoints.Insert(index, item)
                o.Children.Insert(index, item)
                AddHandler item.PointChangedEvent, AddressOf o.PointChangedEventHandler
                alist.Insert(index, item)
                CType(Obj, CurveContour3D).Updata()
        End Select

    End Sub

    Public Function ToArray() As PointContour3D()

        Return alist.ToArray()

    End Function

    ''' <summary>
    ''' Both accessors accept only 0 to Count - 1 and throw ArgumentException otherwise.
    ''' </summary>
    Default Public Property Item(ByVal index As Integer) As PointContour3D
        Get
            If index < 0 Then
                Throw New ArgumentException("Index is Input Error!")
            End If
            If index >= alist.Count Then
                Throw New ArgumentException("Index is Input Error!")
            End If
            Return alist(index)
        End Get
        Set(ByVal value As PointContour3D)
            If index < 0 Then
                Throw New ArgumentException("Index is Input Error!")
            End If
            If index >= alist.Count Then
                Throw New ArgumentException("Index is Input Error!")
            End If

            ' The new point gets the owner's flags and Children slot, and the owner's handler
            ' moves from the old point to the new one. Updata runs before the list slot changes.
            Select Case True
                Case TypeOf Obj Is PolylineContour3D
                    Dim o As PolylineContour3D = CType(Obj, PolylineContour3D)
                    value.IsRoi = o.IsRoi
                    value.Visible = o.ShowPoint
                    value.ShowDirArrow = o.ShowDirArrow
                    ' The owner's Children slot is replaced first (KeyPoints is this list itself).
                    ' The list slot is replaced last, for any owner type.
                    If o.KeyPoints IsNot Me Then o.KeyPoints.Item(index) = value
                    o.Children.Item(index) = value
                    ' The old point is still in alist(index) here, which is why the list slot is
                    ' written only after this.
                    RemoveHandler alist(index).PointChangedEvent, AddressOf o.PointChangedEventHandler
                    AddHandler value.PointChangedEvent, AddressOf o.PointChangedEventHandler
                    o.Updata()
                Case TypeOf Obj Is CurveContour3D
                    Dim o As CurveContour3D = CType(Obj, CurveContour3D)
                    value.IsRoi = o.IsRoi
                    value.Visible = o.ShowPoint
                    value.ShowDirArrow = o.ShowDirArrow
                    If o.KeyPoints IsNot Me Then o.KeyPoints.Item(index) = value
                    o.Children.Item(index) = value
                    RemoveHandler alist(index).PointChangedEvent, AddressOf o.PointChangedEventHandler
                    AddHandler value.PointChangedEvent, AddressOf o.PointChangedEventHandler
                    o.Updata()
            End Select
            ' With an owner of another type, only this assignment happens.
            alist(index) = value
        End Set
    End Property

    ''' <summary>
    ''' For Each over this list goes through a RunnelTEnum constructed on the inner list.
    ''' </summary>
    Public Shadows Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator

        Return New RunnelTEnum(Of PointContour3D)(CType(alist, List(Of PointContour3D)))

    End Function

End Class
End Namespace
