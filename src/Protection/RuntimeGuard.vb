' Declares a guard whose Initialize, kept out of line by NoInlining, runs no statements.
Imports System.Runtime.CompilerServices

Namespace Protection
Friend Class RuntimeGuard
    Private Shared initialized As Boolean

    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Sub Initialize()
    End Sub
End Class
End Namespace
