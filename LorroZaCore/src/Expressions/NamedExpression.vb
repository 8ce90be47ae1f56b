' A persisted, audited expression that has a name, a description and source text. Evaluation asks
' ExpressionCache for the compiled form of Text and delegates to it. Shared queries list every
' expression, load one by name or test whether a name exists. Instance queries fetch the decisions
' and folders that reference this expression by Id, and ExpressionReferenceCache wraps these
' queries. RenameTag rewrites a tag name inside the Text of each listed expression.
Imports System.Text
Imports System.Text.RegularExpressions
Imports Sydatra.Data.Entities
Imports LorroZa.Core.Expressions
Imports LorroZa.Services.Explorer.Model
Imports LorroZa.Services.Processes
Imports Sydatra.Data


Namespace Expressions


  Public Class NamedExpression
    Inherits AuditInfoBase(Of NamedExpression, Guid)


#Region "CONSTRUCTORS"


    Protected Sub New()

      ' Required for persistence services...

    End Sub

    Public Sub New(name As String, desc As String, text As String)

      Me.Name = name
      Me.Description = desc
      Me.Text = text

    End Sub


#End Region


#Region "PROPERTIES"


    Public Overridable Property Name As String

    Public Overridable Property Description As String

    Public Overridable Property Text As String


#End Region


#Region "METHODS"


    Public Overridable Function Evaluate(ent As EntityBase) As Boolean

      Return GetExpression.Evaluate(ent)

    End Function

    Public Overridable Function Evaluate(ctx As ExpressionContext) As Boolean

      Return GetExpression.Evaluate(ctx)

    End Function

    Public Shared Function Exists(name As String) As Boolean

      Return GetQuery("NamedExpression.Exists") _
          .SetString("name", name) _
          .Exists()

    End Function

    ''' <summary>
    ''' The compiled form is looked up from the current Text on every call rather than stored on
    ''' this object.
    ''' </summary>
    Public Overridable Function GetExpression() As Expression

      Return ExpressionCache.GetExpression(Text)

    End Function

    Public Shared Function List() As IEnumerable(Of NamedExpression)

      Return GetQuery("NamedExpression.List").List(Of NamedExpression)

    End Function

    Public Overloads Shared Function Load(name As String) As NamedExpression

      Return GetQuery("NamedExpression.Load") _
          .SetString("name", name) _
          .Result(Of NamedExpression)

    End Function

    Public Overridable Function GetReferencesFromDecisions() As DecisionReferenceCollection

      Dim results = GetQuery("NamedExpression.GetReferencesFromDecisions") _
          .SetGuid("id", Id) _
          .TransList(Of DecisionReferenceDTO)

      Return New DecisionReferenceCollection(results)

    End Function

    Public Overridable Function GetReferencesFromFolders() As FolderReferenceCollection

      Dim results = GetQuery("NamedExpression.GetReferencesFromFolders") _
          .SetGuid("id", Id) _
          .TransList(Of FolderReferenceDTO)

      Return New FolderReferenceCollection(results)

    End Function

    Public Shared Sub RenameTag(oldTag As String, newTag As String)

      ' Every stored expression is loaded and rewritten in memory; only its Text property is
      ' changed here.
      For Each exp In List()

        exp.RenameTags(oldTag, newTag)

      Next

    End Sub


#End Region


#Region "HELPERS"


    Private Sub RenameTags(oldTag As String, newTag As String)

      ' Find all occurrences of the tag within the expression...

      Dim pattern As String = $"(?:#[^#]*#)|\b({Regex.Escape(oldTag)})\b"
      Dim rex As New Regex(pattern, RegexOptions.IgnoreCase)
      Dim matches As MatchCollection = rex.Matches(Me.Text)
      ' If nothing matches, Text is left exactly as it was.
      If matches.Count <= 0 Then Return

      ' Replace all occurrences of the tag with the new name...

      Dim builder As New StringBuilder(Me.Text)

      ' Matches are walked from last to first so that a replacement of a different length cannot
      ' shift the Index of matches still waiting to be handled.
      For i As Integer = matches.Count - 1 To 0 Step -1
        With matches.Item(i)
          ' Matches from the hash branch have no group 1 and are left untouched.
          If .Groups(1).Success Then
            ' In the tag branch group 1 spans the whole match, so Index and Length cover exactly
            ' the tag name.
            builder.Remove(.Index, .Length)
            builder.Insert(.Index, newTag)
          End If
        End With
      Next

      Me.Text = builder.ToString()

    End Sub


#End Region


  End Class


End Namespace
