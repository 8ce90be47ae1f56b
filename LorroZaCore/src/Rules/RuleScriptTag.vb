Imports Sydatra.Data
Imports Sydatra.Data.Entities

Namespace Rules

  ''' <summary>
  ''' A tag that rule scripts can carry, with its description and display color (table
  ''' Rule_Script_Tag). Names are unique.
  ''' </summary>
  Public Class RuleScriptTag
    Inherits AuditInfoBase(Of RuleScriptTag, Guid)

    Protected Sub New()
    End Sub

    Public Sub New(name As String)
      Me.Name = name
    End Sub

    Public Overridable Property Name As String

    Public Overridable Property Description As String

    Public Overridable Property Color As String

    Public Shared Function Exists(name As String) As Boolean
      Return GetQuery("RuleScriptTag.Exists").SetString("name", name).List().Count > 0
    End Function

    Public Shared Function List() As IList(Of RuleScriptTag)
      Return GetQuery("RuleScriptTag.List").List(Of RuleScriptTag)()
    End Function

    Public Overloads Shared Function Load(name As String) As RuleScriptTag
      Return List().FirstOrDefault(Function(t) String.Equals(t.Name, name, StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>
    ''' Renames the tag on every rule script that carries it.
    ''' </summary>
    Public Shared Sub Rename(oldName As String, newName As String)
      For Each script In RuleScript.List()
        If script.Tags.Remove(oldName) Then script.Tags.Add(newName)
      Next
    End Sub

    ''' <summary>
    ''' Takes the tag off every rule script that carries it.
    ''' </summary>
    Public Shared Sub Remove(name As String)
      For Each script In RuleScript.List()
        script.Tags.Remove(name)
      Next
    End Sub

  End Class

End Namespace
