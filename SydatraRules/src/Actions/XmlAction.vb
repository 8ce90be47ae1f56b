Imports System.Xml
Imports System.Xml.Linq
Imports System.Xml.XPath
Imports Sydatra.Rules.Internals

Namespace Actions

    ''' <summary>
    ''' The BASE class for ALL XML-related Actions.
    ''' </summary>
    Friend MustInherit Class XmlAction
        Inherits ActionBase
        ' XElement resolution.
        Private ReadOnly ID As String, IDTerm As Term
        ' XElement path-selection using XPath.
        Private ReadOnly Path As String, PathTerm As Term
        ' Element Name - applied to to the selected XElement.
        Private ReadOnly Name As String, NameTerm As Term
        ' XML value - Set to the BODY of the selected XElement.
        ' -- or -- 
        ' Set to selected XATTRIBUTE.
        Private ReadOnly Value As String, ValueTerm As Term

        ''' <summary>
        ''' Each setting is either a term evaluated on every run or a fixed value read now. When the
        ''' term exists, the fixed field stays Nothing. Path and value are read only if the node has
        ''' them.
        ''' </summary>
        Protected Sub New(node As TreeNode)
            MyBase.New(node)
            Me.IDTerm = node.GetTerm("id", False)
            Me.PathTerm = node.GetTerm("path", False)
            Me.NameTerm = node.GetTerm("name", False)
            Me.ValueTerm = node.GetTerm("value", False)
            If Me.IDTerm Is Nothing Then
                Me.ID = node.GetID()
            End If
            If Me.PathTerm Is Nothing AndAlso node.HasPath() Then
                Me.Path = node.GetPath()
            End If
            If Me.NameTerm Is Nothing Then
                Me.Name = node.GetString("name", Nothing)
            End If
            If Me.ValueTerm Is Nothing AndAlso node.HasValue() Then
                Me.Value = node.GetStringValue()
            End If
        End Sub

        ''' <summary>
        ''' Gets XML content comprising the "subject" of Set, Add, Replace.
        ''' </summary>
        ''' <param name="ctx"></param>
        ''' <returns></returns>
        Protected Function GetContent(ctx As Context) As Object
            ' A Nothing or blank value makes the parse fail, so parsed stays the raw string, which
            ' may be Nothing.
            Dim xmlValue As String = GetValue(ctx)
            ' Assume Object is unparsable String.
            Dim parsed As Object
            ' Only a single well-formed element parses. Any failure keeps the raw string as text,
            ' e.g. "<a/>" becomes an element and "abc" becomes text.
            Try
                parsed = XElement.Parse(xmlValue)
            Catch ex As Exception
                parsed = xmlValue
            End Try

            Dim elementName As String = GetName(ctx)
            ' Without a name, the parsed element or text is returned unwrapped.
            If String.IsNullOrWhiteSpace(elementName) Then Return parsed

            ' Raw value wrapped in a NAMED element.
            Dim content As New XElement(CType(elementName, XName))
            ' A Nothing value gives an empty named element. With name "item", value "5" gives
            ' <item>5</item> and "<a/>" gives <item><a/></item>.
            If parsed IsNot Nothing Then content.Add(parsed)
            Return content
        End Function

        ''' <summary>
        ''' Gets the Name for the element that gets Set, Add, Replace.
        ''' </summary>
        Protected Function GetName(ctx As Context) As String
            ' The name term is evaluated on every call.
            If Me.NameTerm Is Nothing Then Return Me.Name
            Return Me.NameTerm.GetString(ctx)
        End Function

        ''' <summary>
        ''' Gets the XPath-selected PARENT for set-content, set-attribute, add-content, remove-element, clear-element, rename-element 
        ''' and the "assertion subject" for "exists", "not-exists", "count", "equals" (and related). 
        ''' </summary>
        ''' <returns>A single XML Element.</returns>
        Protected Function GetParent(ctx As Context) As XElement
            Dim root As XElement = GetRoot(ctx)
            If root Is Nothing Then Return Nothing

            Dim xpath As String = GetPath(ctx)
            ' A blank path selects the root itself. XPath is evaluated relative to the root
            ' element, only the first match is returned, and no match gives Nothing, which callers
            ' treat as a no-op.
            Return If(String.IsNullOrWhiteSpace(xpath), _
                root, _
                root.XPathSelectElement(xpath))
        End Function

        ''' <summary>
        ''' Gets the XPath expression used to select a PARENT with the ROOT XML hierarchy.
        ''' </summary>
        ''' <param name="ctx"></param>
        ''' <returns></returns>
        Protected Function GetPath(ctx As Context) As String
            Return If(Me.PathTerm Is Nothing, _
                Me.Path, _
                Me.PathTerm.GetString(ctx))
        End Function

        ''' <summary>
        ''' Gets the ROOT XElement targetted in XPath selection used to
        ''' locate the PARENT to contain the selected XElement.
        ''' </summary>
        ''' <param name="ctx"></param>
        ''' <returns></returns>
        Protected Function GetRoot(ctx As Context) As XElement
            ' Exactly one of ID and IDTerm is set by the constructor.
            Return ctx.XElements.GetElement(Node, Me.ID, Me.IDTerm)
        End Function

        ''' <summary>
        ''' Gets an Attribute VALUE or the VALUE for the BODY of an XElement.
        ''' </summary>
        ''' <param name="ctx"></param>
        ''' <returns></returns>
        Protected Function GetValue(ctx As Context) As String
            Return If(Me.ValueTerm Is Nothing, _
                Me.Value, _
                Me.ValueTerm.GetString(ctx))
        End Function

    End Class ' XmlAction


    Friend NotInheritable Class SetContent
        Inherits XmlAction

        Friend NotInheritable Class Factory
            Inherits ActionFactory

            Friend Sub New()
                MyBase.New({"xml-set", "xml-set-content"}, 0, 4, 0, 0)
                RegisterStringTerm("id")
                RegisterStringTerm("path")
                RegisterStringTerm("name")
                RegisterStringTerm("value")
            End Sub

            Public Overrides Function Create(node As TreeNode) As Internals.Action
                Return New SetContent(node)
            End Function

        End Class ' Factory

        Private Sub New(node As TreeNode)
            MyBase.New(node)
        End Sub

        Protected Overrides Function Execute(ctx As Context) As Control
            Dim parent = Me.GetParent(ctx)
            If parent IsNot Nothing Then
                Dim content As Object = GetContent(ctx)
                If content IsNot Nothing Then
                    ' ReplaceNodes swaps the child nodes but keeps the element's attributes.
                    parent.ReplaceNodes(content)
                Else
                    ' Clear content.
                    parent.RemoveNodes()
                End If
            End If
            Return Control.Continue
        End Function

    End Class ' SetContent


    Friend NotInheritable Class SetAttribute
        Inherits XmlAction

        Friend NotInheritable Class Factory
            Inherits ActionFactory

            Friend Sub New()
                MyBase.New("xml-set-attribute", 0, 4, 0, 0)
                RegisterStringTerm("id")
                RegisterStringTerm("path")
                RegisterStringTerm("name")
                RegisterStringTerm("value")
            End Sub

            Public Overrides Function Create(node As TreeNode) As Internals.Action
                Return New SetAttribute(node)
            End Function

        End Class ' Factory

        Private Sub New(node As TreeNode)
            MyBase.New(node)
        End Sub

        Protected Overrides Function Execute(ctx As Context) As Control
            Dim parent = Me.GetParent(ctx)
            If parent IsNot Nothing Then
                Dim name As String = GetName(ctx)
                If Not String.IsNullOrWhiteSpace(name) Then
                    Dim value As Object = GetValue(ctx)
                    ' A Nothing value removes the attribute. A blank name above leaves the element
                    ' untouched.
                    parent.SetAttributeValue(CType(name, XName), value)
                End If
            End If
            Return Control.Continue
        End Function

    End Class ' SetAttribute


    Friend NotInheritable Class AddContent
        Inherits XmlAction

        Friend NotInheritable Class Factory
            Inherits ActionFactory

            Friend Sub New()
                MyBase.New({"xml-add", "xml-add-content"}, 0, 4, 0, 0)
                RegisterStringTerm("id")
                RegisterStringTerm("path")
                RegisterStringTerm("name")
                RegisterStringTerm("value")
            End Sub

            Public Overrides Function Create(node As TreeNode) As Internals.Action
                Return New AddContent(node)
            End Function

        End Class ' Factory

        Private Sub New(node As TreeNode)
            MyBase.New(node)
        End Sub

        Protected Overrides Function Execute(ctx As Context) As Control
            Dim parent = Me.GetParent(ctx)
            If parent IsNot Nothing Then
                Dim content As Object = GetContent(ctx)
                If content IsNot Nothing Then
                    ' Content is appended after any existing children. Without a name and a value,
                    ' nothing is added.
                    parent.Add(content)
                End If
            End If
            Return Control.Continue
        End Function

    End Class ' AddContent

End Namespace
