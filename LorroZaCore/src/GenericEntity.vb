' Concrete entity built by EntityType.CreateEntity. Its Load returns the typed entity through
' CurrentSession.
Imports Sydatra.Data
Imports Sydatra.Data.Audit

<Auditable("AuditEntity")>
Public Class GenericEntity
  Inherits EntityBase

  Protected Sub New()
  End Sub

  Friend Sub New(type As EntityType, name As String)
    MyBase.New(type, name)
  End Sub

  Public Overloads Shared Function Load(id As Integer) As GenericEntity
    Return CurrentSession.Load(Of GenericEntity)(id)
  End Function

End Class
