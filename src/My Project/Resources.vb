Namespace My.Resources
''' <summary>
''' The project's own string resources (My Project/Resources.resx).
''' </summary>
Friend Module Resources
    Friend ReadOnly Property RM As New Global.System.Resources.ResourceManager("Vision.Resources", GetType(Resources).Assembly)
End Module
End Namespace
