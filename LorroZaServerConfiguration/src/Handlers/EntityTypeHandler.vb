Imports System.Xml.Linq

Imports Sydatra.Data
Imports LorroZa.Core
Imports LorroZa.Core.Explorer

Namespace Handlers
  ''' <summary>
  ''' Imports entity types from &lt;entTypes&gt;, one &lt;entType&gt; each as the database's
  ''' ExportEntityType function writes it: attributes id, cid, icon, explorable, root, shortcut,
  ''' securable, copySecurity, folder (the root folder's id) and doc (the default document type);
  ''' elements name, desc, link type="child type id", createDoc and propsDoc (the canvases), view
  ''' (its bounds and design) and the root folder's folders.
  ''' </summary>
  Friend NotInheritable Class EntityTypeHandler
    Inherits ExplorerFolderHandler

    Friend Sub New(task As ImportTask)
      MyBase.New(task)
    End Sub

    Friend Overrides Sub PreImport(root As XElement)
      PreImportCheck("SELECT * FROM [dbo].[Entity_Type] WHERE [IsBuiltIn] = 0", "Found Entity Types.")
    End Sub

    Friend Overrides Sub Import(root As XElement)
      Dim elements = root.<entTypes>.<entType>
      If Not elements.Any() Then Return

      AddInfo("Importing Entity Types ...")

      ' Every type exists before the links between types and the folders below them are made.
      For Each e In elements
        Using New DataSession()
          ImportEntityType(e)
        End Using
      Next
      For Each e In elements
        Using New DataSession()
          Dim entType = Task.LoadEntityType(Integer.Parse(e.@id))
          For Each link In e.<link>
            entType.Links.Add(Task.LoadEntityType(Integer.Parse(link.@type)))
          Next
        End Using
        ImportFolders(Task.ResolveID(Of ExplorerFolder)(Integer.Parse(e.@folder)), e)
      Next
    End Sub

    Friend Overrides Sub Update(root As XElement)
      Dim elements = root.<entTypes>.<entType>
      If Not elements.Any() Then Return

      AddInfo("Updating Entity Types ...")

      For Each e In elements
        Using New DataSession()
          Dim entType = Task.LoadEntityType(Integer.Parse(e.@id))
          ' Document types are imported after entity types, so the default one is set here.
          Dim doc = ParseInteger(e.@doc)
          If doc IsNot Nothing Then entType.DefaultDocType = Task.LoadDocumentType(CInt(doc))
          UpdateCanvas(entType.CreateCanvas, e.<createDoc>)
          UpdateCanvas(entType.PropertiesCanvas, e.<propsDoc>)
          If e.<view>.Any() Then UpdateView(entType.View, e.<view>.First())
          UpdateFolders(e)
        End Using
      Next
    End Sub

    Private Sub ImportEntityType(e As XElement)
      Dim name = GetString(e.<name>)
      SetAction("Creating Entity Type: {0} ...", name)

      Dim entType = EntityType.Create(e.@cid, e.@icon, name, GetString(e.<desc>))
      entType.IsExplorable = ParseBoolean(e.@explorable, True)
      entType.IsRoot = ParseBoolean(e.@root, False)
      entType.IsShortcut = ParseBoolean(e.@shortcut, False)
      entType.IsSecurable = ParseBoolean(e.@securable, False)
      entType.IsParentSecurityCopied = ParseBoolean(e.@copySecurity, False)
      CurrentSession.Flush()

      Task.RegisterID(Of EntityType)(Integer.Parse(e.@id), entType.Id)
      Task.RegisterID(Of ExplorerFolder)(Integer.Parse(e.@folder), entType.RootFolder.Id)
    End Sub

  End Class
End Namespace
