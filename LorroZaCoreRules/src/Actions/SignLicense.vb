' The restricted sign-license term takes exactly one sub-term holding XML text. The text is
' parsed, checked with SchemaValidator and converted to an XmlDocument. The document is signed
' with an RSA key from the "XML_SIGNATURE" key container and returned as formatted XML. Blank
' input gives Nothing. A RuleException passes through unchanged, and any other exception is
' wrapped with this node.
Imports System.Security.Cryptography
Imports Sydatra.Core.Extensions
Imports Sydatra.Rules
Imports Sydatra.Rules.Internals
Imports Sydatra.Core.Licensing
Imports Sydatra.Core.Security

Namespace Actions

    Friend NotInheritable Class [SignLicense]
        Inherits StringTerm

        Private ReadOnly Target As Term

        Private Sub New(ByVal node As TreeNode)
            MyBase.New(node)
            Me.Target = node.SubTerms(0)
        End Sub

        Public Overrides Function GetString(ByVal ctx As Context) As String
            Dim raw = Me.Target.GetString(ctx)
            If (String.IsNullOrWhiteSpace(raw)) Then Return Nothing

            Try
                Dim x = XDocument.Parse(raw)
                SchemaValidator.Validate(x)

                Dim doc = x.ToXmlDocument
                ' A named container makes RSACryptoServiceProvider use the key persisted under
                ' that name, creating it on first use. Every signature therefore uses the same
                ' key.
                Dim params As New CspParameters With {.KeyContainerName = "XML_SIGNATURE"}
                Dim provider As New RSACryptoServiceProvider(params)

                XmlSignature.Sign(doc, provider)

                Return doc.Format(False)

            Catch ex As RuleException
                ' Rethrowing keeps the RuleException's own node and message instead of wrapping
                ' them again.
                Throw
            Catch ex As Exception
                Throw New RuleException(Me.Node, ex, ex.Message)
            End Try
        End Function

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Public Sub New()
                MyBase.New(New String() {"sign-license"}, 1, 1)
                Me.IsRestricted = True
            End Sub

            Public Overrides Function Create(ByVal node As TreeNode) As Term
                Return New [SignLicense](node)
            End Function

        End Class

    End Class

End Namespace
