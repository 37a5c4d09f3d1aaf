' Keeps a per-viewport set of named 3D overlays plus one default overlay. Each overlay is created
' with a back-reference to this collection. The default overlay and the named overlays are guarded
' by separate lock objects.
Namespace Vision
Public NotInheritable Class Overlays3D
    Friend Viewport As View3D
    Friend OverlayDefault As New Overlay3D("Default", Me)
    Friend OverlayList As New List(Of Overlay3D)
    Private DefaultSL As New Object
    Private ItemSL As New Object
    Friend Sub New(ByRef Viewport As View3D)
        Me.Viewport = Viewport
    End Sub

    Public ReadOnly Property [Default] As Overlay3D
        Get
            SyncLock DefaultSL
                ' The default overlay's back-reference is restored here whenever it has been
                ' cleared.
                If OverlayDefault.Overlays Is Nothing Then OverlayDefault.Overlays = Me
                Return OverlayDefault
            End SyncLock
        End Get
    End Property
    ''' <summary>
    ''' Looks up an overlay by exact name and creates and appends one if none matches. As a result,
    ''' it never returns Nothing, and the same name always yields the same instance.
    ''' </summary>
    Default Public ReadOnly Property Item(name As String) As Overlay3D
        Get
            SyncLock ItemSL
                If OverlayList.Count > 0 Then
                    For i = 0 To OverlayList.Count - 1
                        If OverlayList(i).Name = name Then Return OverlayList(i)
                    Next
                    OverlayList.Add(New Overlay3D(name, Me))
                    Return OverlayList(OverlayList.Count - 1)
                Else
                    OverlayList.Add(New Overlay3D(name, Me))
                    Return OverlayList(OverlayList.Count - 1)
                End If
            End SyncLock
        End Get
    End Property

End Class

End Namespace
