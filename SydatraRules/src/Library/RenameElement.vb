' Renames a chosen element of a stored XML document. Execute resolves the element with
' XmlAction.GetParent and the new name with GetName. GetName reads either a literal name attribute
' or a name term evaluated on each run.
Imports System.Xml.Linq
Imports Sydatra.Rules.Internals

Namespace Library

    Friend NotInheritable Class RenameElement
        Inherits XmlAction

        ' Private constructor for static factory.
        Private Sub New(ByVal node As TreeNode)
            MyBase.New(node)
        End Sub

        ' Execute the action.
        Protected Overrides Function Execute(ByVal ctx As Context) As Control
            Dim parent As XElement = GetParent(ctx)
            If parent IsNot Nothing Then
                Dim newName As String = GetName(ctx)
                ' A blank name leaves the element unchanged and never reaches the XName
                ' conversion, which would reject an empty name.
                If Not String.IsNullOrWhiteSpace(newName) Then
                    ' The string converts implicitly to XName, so the {namespace}local form is
                    ' accepted, while a name that is not valid XML throws.
                    parent.Name = newName
                End If
            End If
            Return Control.Continue
        End Function

        ' Action factory.
        ' <xml-rename-element id="key" path="path" name="name" />
        Friend NotInheritable Class Factory
            Inherits ActionFactory

            Friend Sub New()
                MyBase.New("xml-rename", New String() {"xml-rename-element"}, 0, 3)
                RegisterStringTerm("id")
                RegisterStringTerm("path")
                RegisterStringTerm("name")
            End Sub

            Public Overrides Function Create(ByVal node As TreeNode) As internals.Action
                Return New RenameElement(node)
            End Function

        End Class

    End Class

End Namespace
