' Declares an empty class that Home derives from; it adds no members.
Imports LorroZa.Models.Framework

Namespace Framework
    Public Class FrameworkPage

    End Class
End Namespace
