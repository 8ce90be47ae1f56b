' A rule term that reads and writes one named property of a user's Data string, which holds a JSON
' object. The user is loaded through LoadUser from a fixed id or an id term. Reading and assigning
' both parse Data through GetObject, which treats blank Data as an empty object. Assignment then
' rewrites the whole Data string in compact form.
Imports Sydatra.Rules
Imports Sydatra.Rules.Internals
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports LorroZa.Core.Rules.Internals
Imports LorroZa.Core.Security


Namespace Library
Friend NotInheritable Class UserDataTerm
    Inherits StringTerm

    '    ========================================================================
    '       Model: user-data ({name})
    '
    '   Published: v6.2.96
    ' Last Update: v6.2.96
    ' ========================================================================

#Region "Private Members"

    Private ReadOnly ID As String
    Private ReadOnly IDTerm As Term
    Private ReadOnly Name As String

#End Region

#Region "Constructor"

    Private Sub New(node As TreeNode)
        MyBase.New(node)

        Name = node.GetName

        IDTerm = node.GetTerm("id")

        ' ID is only filled when there is no id term, so at most one of ID and IDTerm is set.
        If IDTerm Is Nothing Then ID = node.GetID(Nothing)
    End Sub

#End Region

#Region "Term Overrides"

    Public Overrides Sub AssignTo(ctx As Context, that As Term)
        Dim usr As User = DirectCast(ctx, EntityContext).LoadUser(Node, ID, IDTerm)

        ' Update the data
        Dim obj As JObject = GetObject(usr.Data)
        Dim tok As JToken = obj(Name)
        Dim value As String = that.GetString(ctx)
        ' A blank value becomes Nothing and is written in place of the property's value instead of
        ' an empty string.
        If String.IsNullOrWhiteSpace(value) Then value = Nothing

        ' A missing property is added; an existing one has its value token replaced, which keeps
        ' its position in the object.
        If tok Is Nothing Then
            If value IsNot Nothing Then
                obj.Add(Name, JToken.FromObject(value))
            Else
                obj.Add(Name, Nothing)
            End If
        Else
            If value IsNot Nothing Then
                tok.Replace(JToken.FromObject(value))
            Else
                tok.Replace(Nothing)
            End If
        End If

        ' Formatting.None writes the JSON without indentation. Data is replaced as a whole, so
        ' comments in the stored JSON, which were skipped on load, are lost.
        usr.Data = obj.ToString(Formatting.None)
    End Sub

    Protected Overrides Function GetStringValue(ctx As Context) As String
        Dim usr As User = DirectCast(ctx, EntityContext).LoadUser(Node, ID, IDTerm)
        Dim json As JObject = GetObject(usr.Data)

        Dim tok As JToken = json(Name)

        ' A missing property yields Nothing; a property holding JSON null also converts to Nothing
        ' through CStr.
        Return If(tok Is Nothing, Nothing, CStr(tok))
    End Function

    Private Function GetObject(json As String) As JObject
        ' Blank or whitespace Data is treated as an empty object, so the first assignment can
        ' start from nothing.
        If String.IsNullOrWhiteSpace(json) Then Return New JObject

        ' Comments in stored Data are skipped while parsing. Malformed Data makes JObject.Parse
        ' throw, which fails both reading and assignment.
        Dim settings As New JsonLoadSettings() With {
            .CommentHandling = CommentHandling.Ignore,
            .LineInfoHandling = LineInfoHandling.Load
        }

        Return JObject.Parse(json, settings)
    End Function

#End Region

#Region "Inner Classes"

    Friend NotInheritable Class Factory
        Inherits TermFactory

        Friend Sub New()
            MyBase.New("user-data", 0, 1)

            RegisterStringTerm("id")
        End Sub

        Public Overrides Function Create(node As TreeNode) As Term
            Return New UserDataTerm(node)
        End Function
    End Class

#End Region

End Class
End Namespace
