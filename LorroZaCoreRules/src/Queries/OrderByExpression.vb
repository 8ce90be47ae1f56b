' Holds one ORDER BY entry: its SQL column expression and its sort direction.
Imports System

Namespace Queries

    Friend NotInheritable Class OrderByExpression
        Friend Property Column As String
        Friend Property Ascending As Boolean

        Friend Sub New(ByVal ascending As Boolean)
            Me.Ascending = ascending
        End Sub
    End Class

End Namespace
