' Sets, replaces or removes an attribute on a chosen element of a stored XML document. Execute
' finds the element through XmlAction.GetParent. It takes the attribute name from GetName and the
' value from GetValue, and writes them with SetAttributeValue.
Imports System
Imports System.Xml.Linq
Imports Sydatra.Rules.Internals

Namespace Library

    Friend NotInheritable Class SetAttribute
        Inherits XmlAction

        ' Private constructor for static factory.
        Private Sub New(ByVal node As TreeNode)
            MyBase.New(node)
        End Sub

        ' Execute the action.
        Protected Overrides Function Execute(ByVal ctx As Context) As Control
            Dim parent As XElement = GetParent(ctx)
            If parent IsNot Nothing Then
                Dim attributeName As String = GetName(ctx)
                ' Without a name there is nothing to address, so a blank name skips the write
                ' entirely.
                If Not String.IsNullOrWhiteSpace(attributeName) Then
                    Dim attributeValue As Object = GetValue(ctx)
                    ' SetAttributeValue removes the attribute when the value is Nothing. For
                    ' example, name="x" with no value attribute or term deletes x if it is
                    ' present.
                    parent.SetAttributeValue(attributeName, attributeValue)
                End If
            End If
            Return Control.Continue
        End Function

        ' Action factory.
        ' <xml-set-attribute id="key" name="name" path="path" value="value" />
        Friend NotInheritable Class Factory
            Inherits ActionFactory

            Friend Sub New()
                MyBase.New("xml-set-attribute", 0, 4)
                RegisterStringTerm("id")
                RegisterStringTerm("path")
                RegisterStringTerm("name")
                RegisterStringTerm("value")
            End Sub

            Public Overrides Function Create(ByVal node As TreeNode) As internals.Action
                Return New SetAttribute(node)
            End Function

        End Class

    End Class

End Namespace
