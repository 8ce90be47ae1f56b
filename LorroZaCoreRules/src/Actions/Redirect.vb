' Records a redirect request on the entity context; it does not navigate anything itself. The url
' term is required, while the prompt term and the allow-cancel flag are optional. A blank URL
' leaves etx.Redirect untouched. Otherwise a new RedirectDTO replaces any earlier one, so the last
' redirect that runs wins. A URL of exactly "~", or one starting with "~/", is rewritten against
' Application.URL.
Imports Sydatra.Rules
Imports Sydatra.Rules.Internals
Imports LorroZa.Services.Rules

Namespace Actions

    Friend NotInheritable Class Redirect
        Inherits ActionBase

        Private ReadOnly AllowCancel As Boolean
        Private ReadOnly URLTerm As Term
        Private ReadOnly PromptTerm As Term

        Private Sub New(ByVal node As TreeNode)
            MyBase.New(node)

            Me.URLTerm = node.GetTerm("url", True)
            Me.PromptTerm = node.GetTerm("prompt", False)

            Me.AllowCancel = node.GetBoolean("allow-cancel", False)
        End Sub

        Protected Overrides Function Execute(ByVal ctx As Context) As Internals.Control
            ' The rule context must be an EntityContext, or DirectCast throws
            ' InvalidCastException.
            Dim etx = DirectCast(ctx, EntityContext)
            Dim url = Me.GetURL(ctx)
            ' GetURL returns Nothing for blank input, so whitespace-only URLs never produce a
            ' redirect.
            If Not (String.IsNullOrWhiteSpace(url)) Then
                etx.Redirect = New RedirectDTO() With {
                    .URL = url,
                    .Prompt = Me.GetPrompt(ctx),
                    .AllowCancel = Me.AllowCancel
                }
            End If

            Return Control.None
        End Function

        Private Function GetURL(ByVal ctx As Context) As String
            Dim url = Me.URLTerm.GetString(ctx)
            If (String.IsNullOrWhiteSpace(url)) Then
                Return Nothing
            Else
                ' Handle the fact that we allow ~ and ~/ in place of a
                ' fully qualified URL.
                If url.Equals("~") Then
                    ' Only an exact "~" matches here. Inputs such as " ~" or "~x" pass through
                    ' unchanged.
                    url = Application.URL
                ElseIf url.StartsWith("~/") Then
                    ' For "~/orders/5", Substring(1) gives "/orders/5", which is appended to
                    ' Application.URL. A bare "~/" becomes Application.URL with no trailing slash.
                    If (url.Length > 2) Then
                        url = Application.URL & url.Substring(1)
                    Else
                        url = Application.URL
                    End If
                End If

                Return url
            End If
        End Function

        Private Function GetPrompt(ByVal ctx As Context) As String
            If (Me.PromptTerm Is Nothing) Then Return Nothing

            Dim prompt = Me.PromptTerm.GetString(ctx)
            ' Both a missing prompt term and a blank prompt give Nothing.
            If (Not String.IsNullOrWhiteSpace(prompt)) Then
                Return prompt
            Else
                Return Nothing
            End If
        End Function

        Friend NotInheritable Class Factory
            Inherits ActionFactory

            Friend Sub New()
                MyBase.New("redirect", 1, 2, 0, 0)
                Me.RegisterStringTerm("url")
                Me.RegisterStringTerm("prompt")
            End Sub

            Public Overrides Function Create(ByVal node As TreeNode) As Action
                Return New Redirect(node)
            End Function

        End Class

    End Class

End Namespace
