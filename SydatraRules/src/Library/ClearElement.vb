' Empties a chosen element of a stored XML document. Execute resolves the target through
' XmlAction.GetParent from the id and path inputs and calls RemoveAll. That strips both the
' element's child nodes and its attributes, while the element itself stays in place. With no
' document or no match, nothing happens.
Imports System.Xml.Linq
Imports Sydatra.Rules.Internals

Namespace Library

    Friend NotInheritable Class ClearElement
        Inherits XmlAction

        ' Private constructor for static factory.
        Private Sub New(ByVal node As TreeNode)
            MyBase.New(node)
        End Sub

        ' Execute the action.
        Protected Overrides Function Execute(ByVal ctx As Context) As Control
            Dim parent As XElement = GetParent(ctx)
            If parent IsNot Nothing Then
                parent.RemoveAll()
            End If
            Return Control.Continue
        End Function

        ' Action factory.
        ' <xml-clear-element id="key" path="path" />
        Friend NotInheritable Class Factory
            Inherits ActionFactory

            Friend Sub New()
                MyBase.New("xml-clear", New String() {"xml-clear-element"}, 0, 2)
                ' Only id and path are registered, because clearing needs no name or value.
                RegisterStringTerm("id")
                RegisterStringTerm("path")
            End Sub

            Public Overrides Function Create(ByVal node As TreeNode) As internals.Action
                Return New ClearElement(node)
            End Function

        End Class

    End Class

End Namespace
