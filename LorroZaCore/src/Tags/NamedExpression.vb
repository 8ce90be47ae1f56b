Imports System.Text.RegularExpressions
Imports Sydatra.Data
Imports Sydatra.Data.Audit
Imports Sydatra.Data.Entities

Namespace Tags

  Public Class NamedExpression
    Inherits AuditInfoBase(Of NamedExpression, Guid)

    Public Overridable Property Name As String
    Public Overridable Property Description As String
    Public Overridable Property Text As String

#Region " Constructors "

    Protected Sub New()
      ' NHibernate
    End Sub

    Public Sub New(ByVal name As String, ByVal desc As String, ByVal text As String)
      Me.Name = name
      Me.Description = desc
      Me.Text = text
    End Sub

#End Region

#Region " Evaluate "

    ' Evalluate the Expression for the givrn Entity
    Public Overridable Function Evaluate(ByVal ent As EntityBase) As Boolean
      Return Me.GetExpression().Evaluate(ent)
    End Function

    Public Overridable Function Evaluate(ByVal ctx As Tags.ExpressionContext) As Boolean
      Return Me.GetExpression().Evaluate(ctx)
    End Function

#End Region

#Region " Static "

    ' Check for existence of the given item by name
    Public Shared Function Exists(ByVal name As String) As Boolean
      Dim sql As NHibernate.IQuery = CurrentSession.GetQuery("NamedExpression.Exists")
      sql.SetString("name", name)
      sql.SetMaxResults(1)
      ' SetMaxResults(1) keeps UniqueResult from failing when several rows share the name;
      ' HasValue is False when none exists.
      Return sql.UniqueResult(Of Integer?)().HasValue
    End Function

    Public Overridable Function GetExpression() As Tags.Expression
      Return Tags.ExpressionCache.GetExpression(Me.Text)
    End Function

    ' Load all named Expressions
    Public Shared Function List() As IEnumerable(Of NamedExpression)
      Dim sql As NHibernate.IQuery = CurrentSession.GetQuery("NamedExpression.List")
      Return sql.List(Of NamedExpression)()
    End Function

    ' Load the named Expression
    Public Shared Function Load(ByVal name As String) As NamedExpression
      Dim sql As NHibernate.IQuery = CurrentSession.GetQuery("NamedExpression.Load")
      sql.SetString("name", name)
      ' Nothing when no expression has that name.
      Return sql.UniqueResult(Of NamedExpression)()
    End Function

    ' Rename tags when a process_tag is updated
    Public Shared Sub RenameTags(ByVal oldTag As String, ByVal newTag As String)

      ' Only the loaded instances get new Text; nothing here saves or flushes them.
      For Each item As NamedExpression In NamedExpression.List()
        item.RenameTag(oldTag, newTag)
      Next

    End Sub

    Private Sub RenameTag(ByVal oldTag As String, ByVal newTag As String)

      ' Because we return an amalgamation comment + singular Process Tag, we need to create a matchEvaluater syntax condition
      '
      ' #[^#]*#: Comment "#", followed by zero or more of any character that is not a '#', followed by an ending "#"
      ' \b       : Begins at a word boundary and advances along the first word character that it…
      ' ({0})    : Captures the singular process_tag
      ' \b       : …until it reaches the end of the matching word boundary
      Dim p As String = String.Format("(?:#[^#]*#)|\b({0})\b", System.Text.RegularExpressions.Regex.Escape(If(oldTag, String.Empty)))
      ' The comment alternative comes first, so text inside #...# matches without group 1 and is
      ' left unchanged. Matching is whole-word and case-insensitive: with oldTag "a", only "A" in
      ' "A and ab" matches. A matching word inside a function parameter is replaced as well.
      Dim regex As New System.Text.RegularExpressions.Regex(p, RegexOptions.IgnoreCase)
      Dim matches As System.Text.RegularExpressions.MatchCollection = regex.Matches(Me.Text)
      If matches.Count > 0 Then

        ' Examine matches iteratively starting with the end of the string first
        ' This is so we can place the newTag back into the String at the proper index
        Dim buf As New System.Text.StringBuilder(Me.Text)
        ' Replacing from the last match backward keeps earlier indexes valid: in "a or a" with
        ' newTag "lead", index 5 is replaced first, so index 0 still points at the first "a".
        For i As Integer = (matches.Count - 1) To 0 Step -1
          Dim match As System.Text.RegularExpressions.Match = matches.Item(i)
          If match.Groups.Item(1).Success Then
            ' Remove the matched "old" process_tag and replace with the "new" process_tag
            buf.Remove(match.Index, match.Length)
            buf.Insert(match.Index, newTag)
          End If
        Next
        ' Save the result
        Me.Text = buf.ToString()
      End If

    End Sub

#End Region

  End Class

End Namespace
