' Abstract OpenClosedContour subtype with no members; only subclasses can construct it.
Namespace Vision
Public MustInherit Class ClosedContour
    Inherits OpenClosedContour

#Region "Constructor And Destructor"
    Protected Sub New()
    End Sub
#End Region

End Class

End Namespace
