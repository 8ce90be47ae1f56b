' Three XML rule actions live here: clear, rename and remove. Each locates its target element
' through the inherited GetParent, which takes the element defined under the id and narrows it
' with an optional XPath. If no element is found, the action does nothing and returns Continue.
' Each nested factory registers two keyword aliases for the same action and declares which string
' terms the node may supply.
Imports System.Xml
Imports System.Xml.Linq
Imports Sydatra.Rules.Internals

Namespace Actions

    Friend NotInheritable Class ClearElement
        Inherits XmlAction

        Friend NotInheritable Class Factory
            Inherits ActionFactory

            Friend Sub New()
                ' Both keywords create the same action. "id" and "path" can be given as terms,
                ' which are evaluated at run time, instead of as fixed node values.
                MyBase.New({"xml-clear", "xml-clear-element"}, 0, 2, 0, 0)
                RegisterStringTerm("id")
                RegisterStringTerm("path")
            End Sub

            Public Overrides Function Create(node As TreeNode) As Internals.Action
                Return New ClearElement(node)
            End Function

        End Class ' Factory

        Private Sub New(node As TreeNode)
            MyBase.New(node)
        End Sub

        Protected Overrides Function Execute(ctx As Context) As Control
            Dim parent As XElement = GetParent(ctx)
            ' In LINQ to XML, RemoveAll drops the element's attributes and child nodes but keeps
            ' the element itself and its name.
            If parent IsNot Nothing Then parent.RemoveAll()
            Return Control.Continue
        End Function

    End Class ' ClearElement


    Friend NotInheritable Class RenameElement
        Inherits XmlAction

        Friend NotInheritable Class Factory
            Inherits ActionFactory

            Friend Sub New()
                MyBase.New({"xml-rename", "xml-rename-element"}, 0, 3, 0, 0)
                RegisterStringTerm("id")
                RegisterStringTerm("path")
                RegisterStringTerm("name")
            End Sub

            Public Overrides Function Create(node As TreeNode) As Internals.Action
                Return New RenameElement(node)
            End Function

        End Class ' Factory

        Private Sub New(node As TreeNode)
            MyBase.New(node)
        End Sub

        Protected Overrides Function Execute(ctx As Context) As Control
            Dim parent As XElement = GetParent(ctx)
            If parent IsNot Nothing Then
                Dim name As String = GetName(ctx)
                ' A blank or missing name leaves the element unchanged. A non-blank string
                ' converts implicitly to an XName, so a malformed name raises an exception here.
                If Not String.IsNullOrWhiteSpace(name) Then parent.Name = name
            End If
            Return Control.Continue
        End Function

    End Class ' RenameElement


    Friend NotInheritable Class RemoveElement
        Inherits XmlAction

        Friend NotInheritable Class Factory
            Inherits ActionFactory

            Friend Sub New()
                MyBase.New({"xml-remove", "xml-remove-element"}, 0, 2, 0, 0)
                RegisterStringTerm("id")
                RegisterStringTerm("path")
            End Sub

            Public Overrides Function Create(node As TreeNode) As Internals.Action
                Return New RemoveElement(node)
            End Function

        End Class ' Factory

        Private Sub New(node As TreeNode)
            MyBase.New(node)
        End Sub

        Protected Overrides Function Execute(ctx As Context) As Control
            Dim parent As XElement = GetParent(ctx)
            If parent IsNot Nothing Then
                ' The root element has no parent and could not be detached. This check reports it
                ' as a rule error tied to this node rather than letting Remove fail on its own.
                If parent.Parent Is Nothing Then Throw New RuleException(Node, "Cannot remove root element.")
                parent.Remove()
            End If
            Return Control.Continue
        End Function

    End Class ' RemoveElement

End Namespace
