' Holds a document type's links to entity types, keyed by entity type ID, and brings them in line
' with a wanted set: Update adds any missing link, deletes links not in the set, then flushes the
' session.
Imports Sydatra.Data
Imports Sydatra.Data.Collections
Imports Sydatra.Data.Entities

Namespace Files

   Public Class DocumentTypeLinkCollection
      Inherits MapCollection(Of DocumentTypeLink, DocumentType, EntityType)

#Region " Constructors "

      Protected Sub New()
         MyBase.New()
      End Sub

      Friend Sub New(docType As DocumentType)
         MyBase.New(docType)
      End Sub

#End Region

      Public Overloads Sub Add(type As EntityType)
         Dim ln As DocumentTypeLink = Nothing
         ' Adding an entity type that is already present does nothing, so repeated adds of one ID
         ' leave a single link.
         If Not Me.Items.TryGetValue(type.Id, ln) Then
            ln = New DocumentTypeLink(Me.Parent, type)
            Me.Items(type.Id) = ln
         End If
      End Sub

      Public Overloads Sub Clear()
         ' Iterates over a copied list so the dictionary can change during the loop without
         ' breaking the enumeration.
         For Each link In Me.Items.Values.ToList
            Me.Remove(link.EntityType)
         Next
         Me.Items.Clear()
      End Sub

      Public Sub Update(entTypeIds As IEnumerable(Of Integer))
         Dim entTypes As New List(Of EntityType)
         For Each entTypeId In entTypeIds
            ' IDs that fail to load are skipped, so the update that follows deletes any existing
            ' link for them.
            Dim entType = PersistableBase(Of EntityType, Integer).Load(entTypeId)
            If entType IsNot Nothing Then
               entTypes.Add(entType)
            End If
         Next
         Me.Update(entTypes)
      End Sub

      Public Sub Update(entTypes As IEnumerable(Of EntityType))
         ' Build an index of entity types by ID.
         Dim newItemIDs As New Dictionary(Of Integer, EntityType)
         For Each entType In entTypes
            Me.Add(entType)
            newItemIDs(entType.Id) = entType
         Next

         ' Delete links whose entity type is no longer in the list.
         For Each link In Me.Items.Values.ToList()
            If Not newItemIDs.ContainsKey(link.EntityType.Id) Then
               link.Delete()
            End If
         Next

         CurrentSession.Flush()
      End Sub

   End Class

End Namespace
