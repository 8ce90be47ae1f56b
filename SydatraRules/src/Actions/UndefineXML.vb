' Defines the "undefine-xml" action, which removes the XElement stored under the node's ID from
' the context's element map. It pairs with "define-xml".
Imports System.Xml
Imports System.Xml.XPath
Imports Sydatra.Rules.Internals

Namespace Actions

    Friend NotInheritable Class UndefineXML
        Inherits ActionBase

        Friend NotInheritable Class Factory
            Inherits ActionFactory

            Friend Sub New()
                MyBase.New("undefine-xml", 0, 0, 0, 0)
            End Sub

            Public Overrides Function Create(node As TreeNode) As Internals.Action
                Return New UndefineXML(node)
            End Function

        End Class ' Factory

        Private ReadOnly ID As String

        Private Sub New(node As TreeNode)
            MyBase.New(node)
            ' The ID is fixed when the node is built, not evaluated at run time.
            Me.ID = node.GetID()
        End Sub

        Protected Overrides Function Execute(ctx As Context) As Control
            ' The node is passed along with the ID, likely so the map can attribute any failure to
            ' this rule node.
            ctx.XElements.Undefine(Node, Me.ID)
            Return Control.Continue
        End Function

    End Class

End Namespace
