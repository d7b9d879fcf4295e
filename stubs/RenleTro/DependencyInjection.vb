' Stand-in for the maker's general library (RenleTro.DependencyInjection): the constructor that the
' service calls. The service resolves nothing through it, so the stand-in registers nothing.
Namespace RenleTro.DependencyInjection
    Public Class DependencyInjection
        Public Sub New()
        End Sub
    End Class
End Namespace
