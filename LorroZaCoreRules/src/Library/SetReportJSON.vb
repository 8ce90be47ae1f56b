' A rule action that selects a JSON object through a JTokenRef built from the node's id and path,
' then makes it the entity context's report JSON. It requires an active rules report and resolves
' the root first, then the optional path within it. It rejects a path that finds nothing, and a
' token that is not an object.
Imports Sydatra.Rules
Imports Sydatra.Rules.Internals
Imports Sydatra.Rules.Library
Imports Newtonsoft.Json.Linq

Namespace Library
Friend NotInheritable Class SetReportJSON
    Inherits ActionBase

    '    ========================================================================
    '       Model: report-set-json ({id}/{path})
    '
    ' Last Update: v6.1.52
    ' ========================================================================

#Region "Private Members"

    Private ReadOnly Ref As JTokenRef

#End Region

#Region "Constructor"

    Private Sub New(node As TreeNode)
        MyBase.New(node)

        Ref = New JTokenRef(node, False)
    End Sub

#End Region

#Region "Action Overrides"

    Protected Overrides Function Execute(ctx As Context) As Control
        Dim ectx As EntityContext = DirectCast(ctx, EntityContext)

        If Not ectx.IsReport Then
            Throw New RuleException(Node, "({0}) requires an active rules report.", Keyword)
        End If

        ' Get the root JSON
        Dim root As JToken = Ref.GetRoot(ctx)

        ' Get the JSON token and make sure it's an object
        Dim path As String = Ref.GetPath(ctx)
        Dim token As JToken

        ' A blank path selects the root itself; otherwise SelectToken applies the path to the
        ' root, so a path of items[0] picks the first element of the root's items array.
        If String.IsNullOrWhiteSpace(path) Then
            token = root
        Else
            token = root.SelectToken(path)

            If token Is Nothing Then Throw New RuleException(Node, My.Resources.ERR_JSON_PATH_NOT_FOUND, path)
        End If

        ' TryCast returns Nothing for arrays and plain values, so a single check rejects every
        ' non-object; a root array with a blank path also fails here.
        Dim obj As JObject = TryCast(token, JObject)

        If obj Is Nothing Then Throw New RuleException(Node, "({0}) requires a JSON object.", Keyword)

        ' Set the report JSON object
        ectx.ReportJSON = obj

        Return Control.Continue
    End Function

#End Region

#Region "Inner Classes"

    Friend NotInheritable Class Factory
        Inherits ActionFactory

        Friend Sub New()
            MyBase.New("report-set-json", 0, 2)

            RegisterStringTerm("id")
            RegisterStringTerm("path")
        End Sub

        Public Overrides Function Create(node As TreeNode) As Action
            Return New SetReportJSON(node)
        End Function
    End Class

#End Region

End Class
End Namespace
