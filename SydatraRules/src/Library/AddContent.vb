' Appends XML content to a chosen element of a stored document. Execute asks the XmlAction base
' for the target element, built from the id and path inputs, and for the content, built from the
' value and name inputs. It adds the content only when both the element and the content exist, and
' it always lets the rule sheet continue.
Imports System.Xml.Linq
Imports Sydatra.Rules.Internals

Namespace Library

    Friend NotInheritable Class AddContent
        Inherits XmlAction

        ' Private constructor for static factory.
        Private Sub New(node As TreeNode)
            MyBase.New(node)
        End Sub

        ' Execute the action.
        Protected Overrides Function Execute(ctx As Context) As Control
            Dim parent As XElement = GetParent(ctx)
            ' A missing document, or an XPath that matches nothing, makes the action do nothing
            ' instead of raising an error.
            If parent IsNot Nothing Then
                Dim content As Object = GetContent(ctx)
                ' GetContent gives Nothing only when both value and name are absent.
                If content IsNot Nothing Then
                    parent.Add(content)
                End If
            End If
            Return Control.Continue
        End Function

        ' Action factory.
        ' <xml-add-content id="key" name="name" path="path">content</xml-add-content>
        Friend NotInheritable Class Factory
            Inherits ActionFactory

            Friend Sub New()
                MyBase.New("xml-add", New String() {"xml-add-content"}, 0, 4)
                ' These four registered names are the same attributes XmlAction reads with
                ' GetTerm: id, path, name and value.
                RegisterStringTerm("id")
                RegisterStringTerm("path")
                RegisterStringTerm("name")
                RegisterStringTerm("value")
            End Sub

            Public Overrides Function Create(node As TreeNode) As internals.Action
                Return New AddContent(node)
            End Function

        End Class

    End Class

End Namespace
