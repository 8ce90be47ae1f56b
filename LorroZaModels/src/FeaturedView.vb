' Declares an empty public class that has no members and no behavior.
Imports LorroZa.Core
Imports LorroZa.Core.Queries
Imports System.ComponentModel.DataAnnotations

Public Class FeaturedView

End Class
