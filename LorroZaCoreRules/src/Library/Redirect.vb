' Stores a RedirectDTO on the entity context to say where the client should be sent after the rule
' run. A redirect targets either an explicit URL or an entity with an optional folder, and the
' constructor forbids mixing a URL with either of the others. Execute builds the DTO, with both
' flags and the resolved URL, before anything else. It then drops the redirect when redirects are
' ignored, uses the URL when there is one, or otherwise resolves the entity and folder IDs. If no
' entity is found, nothing is stored.
Imports Sydatra.Core.Extensions
Imports Sydatra.Rules.Internals
Imports LorroZa.Core
Imports LorroZa.Services.Rules

Namespace Library
  Friend NotInheritable Class Redirect
    Inherits Sydatra.Rules.Internals.ActionBase

    Private ReadOnly AllowOnAlert As Boolean
    Private ReadOnly AllowOnError As Boolean
    Private ReadOnly EntityTerm As Sydatra.Rules.Internals.Term
    Private ReadOnly FolderTerm As Sydatra.Rules.Internals.Term
    Private ReadOnly URLTerm As Sydatra.Rules.Internals.Term

    Private Sub New(ByVal node As Sydatra.Rules.Internals.TreeNode)
      MyBase.New(node)

      ' Defaults are True for allow-on-alert and False for allow-on-error; this class only copies
      ' both flags into the DTO.
      Me.AllowOnAlert = node.GetBoolean("allow-on-alert", True)
      Me.AllowOnError = node.GetBoolean("allow-on-error", False)
      Me.EntityTerm = node.GetTerm("entity", False)
      Me.FolderTerm = node.GetTerm("folder", False)
      Me.URLTerm = node.GetTerm("url", False)

      ' URL and entity or folder are mutually exclusive; the check runs at build time, so a rule
      ' that combines them fails before it ever runs.
      If Not (Me.URLTerm Is Nothing) Then
        If Not (Me.EntityTerm Is Nothing) Then
          Throw New Sydatra.Rules.RuleException(Me.URLTerm.Node, "URL not allowed in combination with Entity.")
        ElseIf Not (Me.FolderTerm Is Nothing) Then
          Throw New Sydatra.Rules.RuleException(Me.URLTerm.Node, "URL not allowed in combination with Folder.")
        End If
      End If
    End Sub

    Protected Overrides Function Execute(ByVal ctx As Sydatra.Rules.Context) As Sydatra.Rules.Internals.Control
      Dim etx As EntityContext = CType(ctx, EntityContext)
      ' GetRedirect evaluates the URL term before the ignore check, so a blank URL term throws
      ' even when the redirect would be ignored.
      Dim red As RedirectDTO = Me.GetRedirect(etx)

      If (etx.IsRedirectIgnored) Then
        ' The null-conditional call means that with no task, an ignored redirect leaves no
        ' warning.
        etx.Task?.AddWarn("Ignored redirect.")
      ElseIf Not (String.IsNullOrWhiteSpace(red.URL)) Then
        etx.Redirect = red
      Else
        ' With no URL, the target falls back to an entity.
        Dim ent As EntityBase = Me.GetEntity(etx)

        ' GetEntity throws on every failure except the default-target path, so Nothing here means
        ' there is no target entity; no redirect is set, and any earlier etx.Redirect stays.
        If Not (ent Is Nothing) Then
          red.EntityID = ent.Id
          red.FolderID = Me.GetFolderID(ctx, ent)

          etx.Redirect = red
        End If
      End If

      Return Sydatra.Rules.Internals.Control.Continue
    End Function

    Private Function GetRedirect(ByVal etx As EntityContext) As RedirectDTO
      Return New RedirectDTO With {
        .AllowOnAlert = Me.AllowOnAlert,
        .AllowOnError = Me.AllowOnError,
        .URL = Me.GetURL(etx)
      }
    End Function

    Private Function GetEntity(ByVal etx As EntityContext) As EntityBase
      Dim result As EntityBase

      ' No entity term, or one with no sub-terms that evaluates blank, falls back to the first
      ' target entity. Otherwise the term must give the ID of a loadable entity: entity="" uses
      ' target 0, and entity="42" uses etx.GetEntity(42) or throws.
      If (Me.EntityTerm Is Nothing) Then
        result = etx.GetTargetEntity(0)
      ElseIf (Me.EntityTerm.Node.SubTerms.Count = 0 AndAlso String.IsNullOrWhiteSpace(Me.EntityTerm.GetString(etx))) Then
        result = etx.GetTargetEntity(0)
      Else
        ' A term that yields no integer is an error rather than a fallback to the target entity.
        Dim id As Integer? = Me.EntityTerm.GetInteger(etx)

        If Not (id.HasValue) Then
          Throw New Sydatra.Rules.RuleException(Me.EntityTerm.Node, "Entity term must have a value.")
        Else
          Dim ent As EntityBase = etx.GetEntity(id.Value)

          If (ent Is Nothing) Then
            Throw New Sydatra.Rules.RuleException(Me.EntityTerm.Node, "Entity not found.")
          Else
            result = ent
          End If
        End If
      End If

      Return result
    End Function

    Private Function GetFolderID(ByVal ctx As Sydatra.Rules.Context, ByVal ent As EntityBase) As Integer?
      Dim result As Integer?

      ' The result stays Nothing when there is no folder term; when the term is present, its value
      ' is required.
      If Not (Me.FolderTerm Is Nothing) Then
        Dim value As String = Me.FolderTerm.GetString(ctx).TrimOrNull()

        If (String.IsNullOrWhiteSpace(value)) Then
          Throw New Sydatra.Rules.RuleException(Me.FolderTerm.Node, "Folder term must have a value.")
        Else
          Dim id As Integer
          Dim folder As Explorer.ExplorerFolder

          ' Numeric text such as "17" loads the folder by ID. Any other text is looked up together
          ' with the entity type's CustomId.
          If (Integer.TryParse(value, id)) Then
            folder = Explorer.ExplorerFolder.Load(id)
          Else
            folder = Explorer.ExplorerFolder.Load(ent.Type.CustomId, value)
          End If

          If (folder Is Nothing) Then
            Throw New Sydatra.Rules.RuleException(Me.FolderTerm.Node, "Folder not found: {0}", value)
          Else
            result = folder.Id
          End If
        End If
      End If

      Return result
    End Function

    Private Function GetURL(ByVal ctx As Sydatra.Rules.Context) As String
      Dim result As String

      ' Without a URL term the result stays Nothing, which Execute's IsNullOrWhiteSpace check
      ' treats as "no URL".
      If Not (Me.URLTerm Is Nothing) Then
        result = Me.URLTerm.GetString(ctx).TrimOrNull()

        If (String.IsNullOrWhiteSpace(result)) Then
          Throw New Sydatra.Rules.RuleException(Me.URLTerm.Node, "URL term must have a value.")
        ElseIf (result.Equals("~") OrElse result.Equals("~/")) Then
          result = Application.URL
        ElseIf (result.StartsWith("~/")) Then
          result = (Application.URL & result.Substring(1))
        End If
      End If

      Return result
    End Function


    Friend NotInheritable Class Factory
      Inherits Sydatra.Rules.Internals.ActionFactory

      Friend Sub New()
        MyBase.New("redirect", 1, 2, 0, 0)

        MyBase.RegisterStringTerm("entity")
        MyBase.RegisterStringTerm("folder")
        MyBase.RegisterStringTerm("url")
      End Sub

      Public Overrides Function Create(ByVal node As Sydatra.Rules.Internals.TreeNode) As Sydatra.Rules.Internals.Action
        Return New Redirect(node)
      End Function

    End Class

  End Class
End Namespace
