Imports System.Xml.Linq

Imports Sydatra.Data
Imports LorroZa.Core.Files

Namespace Handlers
  ''' <summary>
  ''' Imports document types from &lt;docTypes&gt;, one &lt;docType&gt; each as the database's
  ''' ExportDocumentTypes function writes them: attributes id, cid, assignable and default;
  ''' elements name, desc, category, link type="entity type id" and doc (the canvas). The default
  ''' type is not made again: its id maps to this database's default.
  ''' </summary>
  Friend NotInheritable Class DocumentTypeHandler
    Inherits ExplorerFolderHandler

    Friend Sub New(task As ImportTask)
      MyBase.New(task)
    End Sub

    Friend Overrides Sub PreImport(root As XElement)
      PreImportCheck("SELECT * FROM [dbo].[Document_Type] WHERE [IsDefault] = 0", "Found Document Types.")
    End Sub

    Friend Overrides Sub Import(root As XElement)
      Dim elements = root.<docTypes>.<docType>
      If Not elements.Any() Then Return

      AddInfo("Importing Document Types ...")

      For Each e In elements
        Using New DataSession()
          ImportDocumentType(e)
        End Using
      Next
    End Sub

    Friend Overrides Sub Update(root As XElement)
      Dim elements = root.<docTypes>.<docType>
      If Not elements.Any() Then Return

      AddInfo("Updating Document Types ...")

      For Each e In elements
        Using New DataSession()
          Dim docType = Task.LoadDocumentType(Integer.Parse(e.@id))
          UpdateCanvas(docType.Canvas, e.<doc>)
        End Using
      Next
    End Sub

    Private Sub ImportDocumentType(e As XElement)
      Dim name = GetString(e.<name>)
      SetAction("Creating Document Type: {0} ...", name)

      Dim docType As DocumentType
      If ParseBoolean(e.@default, False) Then
        docType = DocumentType.InitDefault()
      Else
        docType = New DocumentType(name, GetString(e.<desc>))
        docType.Category = GetString(e.<category>)
        docType.IsAssignable = ParseBoolean(e.@assignable, False)
        docType.Persist()
        If Not String.IsNullOrWhiteSpace(e.@cid) Then docType.SetCustomId(e.@cid, False)
      End If
      For Each link In e.<link>
        docType.Links.Add(Task.LoadEntityType(Integer.Parse(link.@type)))
      Next
      CurrentSession.Flush()

      Task.RegisterID(Of DocumentType)(Integer.Parse(e.@id), docType.Id)
    End Sub

  End Class
End Namespace
