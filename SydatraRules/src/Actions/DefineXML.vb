' Defines the "define-xml" action, which parses an XML string into an XElement and stores it in
' the context's element map under the node's ID. Later XML actions look up that ID to find their
' root. The source text is either a fixed node value or a term evaluated on each run.
Imports System.Xml
Imports System.Xml.Linq
Imports System.Xml.XPath
Imports Sydatra.Rules.Internals

Namespace Actions

    Friend NotInheritable Class DefineXML
        Inherits ActionBase

        Friend NotInheritable Class Factory
            Inherits ActionFactory

            Friend Sub New()
                MyBase.New("define-xml", 0, 1, 0, 0)
                RegisterStringTerm("value")
            End Sub

            Public Overrides Function Create(node As TreeNode) As Internals.Action
                Return New DefineXML(node)
            End Function

        End Class ' Factory

        ''' <summary>
        ''' ID is fixed at construction. Exactly one of Value or ValueTerm is set, depending on
        ''' whether the node has subterms.
        ''' </summary>
        Private ReadOnly ID As String, Value As String, ValueTerm As Term

        Private Sub New(node As TreeNode)
            MyBase.New(node)
            Me.ID = node.GetID()
            ' A first subterm takes precedence; any further subterms are not read here.
            If node.SubTerms.Count > 0 Then
                Me.ValueTerm = node.SubTerms(0)
            Else
                Me.Value = node.GetStringValue()
            End If
        End Sub

        Protected Overrides Function Execute(ctx As Context) As Control
            Dim element As XElement = CreateElement(ctx)
            ctx.XElements.Define(Node, Me.ID, element)
            Return Control.Continue
        End Function

        Private Function CreateElement(ctx As Context) As XElement
            Dim xml As String = GetValue(ctx)
            ' Blank input is rejected before parsing, so the map never receives an element built
            ' from empty text.
            If String.IsNullOrWhiteSpace(xml) Then Throw New RuleException(Node, "XML must not be null or empty.")
            Try
                Return XElement.Parse(xml)
            Catch e As Exception
                ' Any parse failure is rewrapped with the node and the original exception, so the
                ' rule location stays attached to the error.
                Throw New RuleException(Node, e, "Failed to parse XML.")
            End Try
        End Function

        Protected Function GetValue(ctx As Context) As String
            Return If(ValueTerm Is Nothing, Value, ValueTerm.GetString(ctx))
        End Function

    End Class

End Namespace
