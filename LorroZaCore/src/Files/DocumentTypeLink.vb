' Links a document type to an entity type as an item in the document type's Links collection, with
' the document type as parent and the entity type as child; links can also be deleted in bulk by
' entity type.
Imports Sydatra.Data
Imports Sydatra.Data.Collections
Imports Sydatra.Data.Entities

Namespace Files

   Public Class DocumentTypeLink
      Inherits MapCollectionItem(Of DocumentTypeLink, DocumentType, EntityType)

      Public Overridable Property DocumentType As DocumentType
         Get
            Return Me.Parent
         End Get
         Protected Set(value As DocumentType)
            Me.Parent = value
         End Set
      End Property

      Public Overridable Property EntityType As EntityType
         Get
            Return Me.Child
         End Get
         Protected Set(value As EntityType)
            Me.Child = value
         End Set
      End Property

#Region " Constructors "

      Protected Sub New()
         MyBase.New()
      End Sub

      Friend Sub New(doctype As DocumentType, entType As EntityType)
         MyBase.New(doctype, entType)
      End Sub

      Public Overrides Sub Delete()
         ' Removal through the owning collection is tried first; the base delete runs only when
         ' that removal returns False.
         If Not Me.DocumentType.Links.Remove(Me.EntityType) Then
            MyBase.Delete()
         End If
      End Sub

#End Region

      Public Shared Sub DeleteByEntityType(entType As EntityType)
         PersistableBase(Of DocumentTypeLink, Integer).GetQuery("DocumentTypeLink.DeleteByEntityType").SetInt32("etid", entType.Id).Execute()
      End Sub

   End Class

End Namespace
