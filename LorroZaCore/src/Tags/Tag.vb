' Defines a named, audited tag stored with a Guid key. Static helpers look tags up by name, check
' whether a name exists, and load the full list of names as a TagSet. Instance methods find the
' decisions and named expressions that refer to a tag by name; TagReferenceCache holds on to their
' results.
Imports Sydatra.Core.Internals
Imports Sydatra.Data
Imports Sydatra.Data.Entities

Namespace Tags

    Public Class Tag
        Inherits AuditInfoBase(Of Tag, Guid)

        ''' <summary>
        ''' A name must start with an ASCII letter, followed by letters, digits, underscores or
        ''' hyphens. For example, "a-1" matches and "1a" does not. The constructor does not apply
        ''' this check.
        ''' </summary>
        Public Shared ReadOnly Pattern As Pattern = New Pattern("^[A-Za-z][A-Za-z0-9_\-]*$",
                My.Resources.TAG_PATTERN)

#Region " Properties "

        Public Overridable Property Name As String

        Public Overridable Property Description As String

#End Region

#Region " Configuration "

        Protected Sub New()
        End Sub

        Public Sub New(name As String, Optional desc As String = Nothing)
            If String.IsNullOrWhiteSpace(name) Then
                ' A whitespace-only name is rejected with ArgumentNullException, the same as
                ' Nothing.
                Throw New ArgumentNullException(NameOf(name))
            End If
            Me.Name = name
            Me.Description = desc
        End Sub

#End Region

#Region " Public Methods "

        Public Overridable Function GetReferencesFromDecisions() As LorroZa.Services.Processes.DecisionReferenceCollection
            Dim refs = GetQuery("Tag.GetReferencesFromDecisions").SetString("tag", Me.Name).TransList(Of LorroZa.Services.Processes.DecisionReferenceDTO)
            Return New LorroZa.Services.Processes.DecisionReferenceCollection(refs)
        End Function

        Public Overridable Function GetReferencesFromExpressions() As LorroZa.Services.Expressions.ExpressionReferenceCollection
            Dim refs As New LorroZa.Services.Expressions.ExpressionReferenceCollection
            ' Every named expression is loaded and its tag references are checked for this tag's
            ' name, so the cost grows with the number of expressions.
            For Each namex In Expressions.NamedExpression.List()
                If namex.GetExpression.TagReferences.Contains(Me.Name) Then
                    Dim [ref] As New LorroZa.Services.Expressions.ExpressionReferenceDTO With {
                        .ID = namex.Id,
                        .Name = namex.Name
                    }
                    refs.Add([ref])
                End If
            Next
            Return refs
        End Function

        Public Shared Function Exists(name As String) As Boolean
            ' Names are bound as ANSI strings here and in Load.
            Return GetQuery("Tag.Exists").SetAnsiString("name", name).Exists
        End Function

        Public Shared Function GetTagSet() As TagSet
            Return New TagSet(GetQuery("Tag.GetTagSet").List(Of String))
        End Function

        Public Shared Function Load(name As String) As Tag
            Return GetQuery("Tag.Load").SetAnsiString("name", name).Result(Of Tag)
        End Function

#End Region

    End Class

End Namespace
