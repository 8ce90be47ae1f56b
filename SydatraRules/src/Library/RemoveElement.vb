' Deletes a chosen element from a stored XML document. Execute locates the element through
' XmlAction.GetParent and detaches it from its parent. Nothing happens when the document or the
' XPath target is missing.
Imports System.Xml.Linq
Imports Sydatra.Rules.Internals

Namespace Library

    Friend NotInheritable Class RemoveElement
        Inherits XmlAction

        ' Private constructor for static factory.
        Private Sub New(ByVal node As TreeNode)
            MyBase.New(node)
        End Sub

        ' Execute the action.
        Protected Overrides Function Execute(ByVal ctx As Context) As Control
            Dim parent As XElement = GetParent(ctx)
            If parent IsNot Nothing Then
                ' A blank path returns the stored root itself, whose Parent is Nothing. Removing a
                ' parentless element is therefore rejected with a RuleException that names this
                ' node.
                If parent.Parent Is Nothing Then
                    Throw New RuleException(Node, "Cannot remove root element.")
                End If
                ' After Remove, the element is no longer reachable from the stored document, so
                ' later path lookups will not find it.
                parent.Remove()
            End If
            Return Control.Continue
        End Function

        ' Action factory.
        ' <xml-remove-element id="key" path="path" />
        Friend NotInheritable Class Factory
            Inherits ActionFactory

            Friend Sub New()
                MyBase.New("xml-remove", New String() {"xml-remove-element"}, 0, 2)
                RegisterStringTerm("id")
                RegisterStringTerm("path")
            End Sub

            Public Overrides Function Create(ByVal node As TreeNode) As internals.Action
                Return New RemoveElement(node)
            End Function

        End Class

    End Class

End Namespace
