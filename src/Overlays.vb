' Keeps the overlays attached to one VisionImage: a default overlay plus a list of named overlays,
' where a named overlay is created the first time it is looked up. Reads of the default overlay
' and lookups by name are each guarded by their own lock object. CopyTo replaces another image's
' overlays with this one's contents. OnRefreshImage asks each viewer in the image's viewer list to
' refresh and drops Nothing entries as it goes.
Imports System.ComponentModel
Imports OpenCvSharp

Namespace Vision
Public NotInheritable Class Overlays
    Friend Image As VisionImage
    Friend OverlayDefault As Overlay = New Overlay(Tools.Emoji.G & Tools.Emoji.RT & id, Me)
    Friend OverlayList As List(Of Overlay) = New List(Of Overlay)()
    ''' <summary>
    ''' Separate lock objects let reads of the default overlay and lookups of named overlays run
    ''' without blocking each other.
    ''' </summary>
    Private DefaultSL = New Object()
    Private ItemSL = New Object()

    Public ReadOnly Property [Default] As Overlay
        Get
            SyncLock DefaultSL
                ' Restores the back-reference to this collection if the default overlay has none
                ' before handing it out.
                If OverlayDefault.Overlays Is Nothing Then OverlayDefault.Overlays = Me
                Return OverlayDefault
            End SyncLock
        End Get
    End Property

    Default Public ReadOnly Property Item(name As String) As Overlay
        Get
            SyncLock ItemSL

                ' This is get-or-create: a linear search returns the first overlay with a matching
                ' name, and otherwise a new overlay with that name is appended and returned, so
                ' reading an unknown name grows the list.
                If OverlayList.Count > 0 Then
                    For i As Integer = 0 To OverlayList.Count - 1
                        Dim ov = OverlayList(i)
                        If (ov.Name = name) Then
                            Return ov
                        End If
                    Next
                    OverlayList.Add(New Overlay(name, Me))
                    Return OverlayList(OverlayList.Count - 1)
                Else
                    OverlayList.Add(New Overlay(name, Me))
                    Return OverlayList(OverlayList.Count - 1)
                End If
            End SyncLock
        End Get
    End Property

    Public Sub CopyTo(destination As VisionImage)
        destination.Overlays.OverlayDefault.Clear()
        destination.Overlays.OverlayList.Clear()
        If (OverlayDefault.Item.Count > 0) Then destination.Overlays.OverlayDefault.Item.AddRange(OverlayDefault.Item.ToArray())
        If (OverlayList.Count > 0) Then destination.Overlays.OverlayList.AddRange(OverlayList.ToArray())
    End Sub
    Friend Sub OnRefreshImage()
        If (Me.Image.ImageViewerList.Count > 0) Then
            For j As Integer = 0 To Me.Image.ImageViewerList.Count - 1
                ' The For bound is evaluated once, so after removals j can run past the shrunken
                ' list. With three viewers and Nothing at index 1, the removal leaves two and j
                ' revisits 1; then j = 2 stops here. Stepping j back keeps the element that slid
                ' into the removed slot from being skipped.
                If j >= Me.Image.ImageViewerList.Count Then Exit For
                If (Me.Image.ImageViewerList(j) Is Nothing) Then
                    Me.Image.ImageViewerList.RemoveAt(j)
                    j -= 1
                Else
                    Me.Image.ImageViewerList(j).OnRefreshImage()
                End If
            Next j
        End If
    End Sub
End Class
End Namespace
