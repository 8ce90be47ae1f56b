' Backs the relationship editor. It lists explorable entity types as id and name pairs and reports
' a rule violation when there are none.
Imports LorroZa.Web
Imports LorroZa.Core

Namespace EntityTypes
    Public Class EntityTypeRelationshipsDialog

        Public Sub New()
            If GetEntityTypes().Count() = 0 Then
                RuleViolationManager.Throw("The relationship editor requires that at least one entity type be defined.")
            End If
        End Sub

        ''' <summary>
        ''' Each type is reduced to an anonymous object with just Id and Name.
        ''' </summary>
        Function GetEntityTypes() As List(Of Object)
            Dim types As New List(Of Object)
            For Each explorableType As EntityType In EntityType.ListExplorable()
                types.Add(New With {.Id = explorableType.Id, .Name = explorableType.Name})
            Next explorableType
            Return types
        End Function

    End Class
End Namespace
