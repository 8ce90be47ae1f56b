' Replaces the children of a chosen element of a stored XML document. Execute finds the element
' through XmlAction.GetParent and builds the new content with GetContent. GetContent parses value
' as XML when it can, otherwise uses it as text, and optionally wraps it in an element named by
' name.
Imports System.Xml.Linq
Imports Sydatra.Rules.Internals

Namespace Library

    Friend NotInheritable Class SetContent
        Inherits XmlAction

        ' Private constructor for static factory.
        Private Sub New(ByVal node As TreeNode)
            MyBase.New(node)
        End Sub

        ' Execute the action.
        Protected Overrides Function Execute(ByVal ctx As Context) As Control
            Dim parent As XElement = GetParent(ctx)
            If parent IsNot Nothing Then
                Dim content As Object = GetContent(ctx)
                If content IsNot Nothing Then
                    ' ReplaceNodes swaps the child nodes but keeps the element's attributes,
                    ' unlike the RemoveAll used by ClearElement.
                    parent.ReplaceNodes(content)
                Else
                    ' Content is Nothing only when both value and name are absent. The element is
                    ' then left with no child nodes.
                    parent.RemoveNodes()
                End If
            End If
            Return Control.Continue
        End Function

        ' Action factory.
        ' <xml-set-content id="key" name="name" path="path">content</xml-set-content>
        Friend NotInheritable Class Factory
            Inherits ActionFactory

            Friend Sub New()
                MyBase.New("xml-set", New String() {"xml-set-content"}, 0, 4)
                RegisterStringTerm("id")
                RegisterStringTerm("path")
                RegisterStringTerm("name")
                RegisterStringTerm("value")
            End Sub

            Public Overrides Function Create(ByVal node As TreeNode) As internals.Action
                Return New SetContent(node)
            End Function

        End Class

    End Class

End Namespace
