' Shared base for the actions that edit stored XML documents. Each of its four inputs (id, path,
' name and value) is either a literal captured at construction or a term evaluated on every run,
' and the Get helpers pick whichever one is present. GetRoot fetches the document through the
' context, and GetParent narrows it with an XPath. GetContent turns the value into either parsed
' XML or plain text.
Imports System
Imports System.Xml.Linq
Imports System.Xml.XPath
Imports Sydatra.Rules.Internals

Namespace Library
    ' ReSharper disable MemberCanBeInternal

    Friend MustInherit Class XmlAction
        Inherits ActionBase

        ''' <summary>
        ''' Each literal field is filled only when its matching term is absent, and the Get helpers
        ''' check the term first.
        ''' </summary>
        Private ReadOnly ID As String
        Private ReadOnly IDTerm As Term

        Private ReadOnly Path As String
        Private ReadOnly PathTerm As Term

        Private ReadOnly Name As String
        Private ReadOnly NameTerm As Term

        Private ReadOnly Value As String
        Private ReadOnly ValueTerm As Term

        Protected Sub New(ByVal node As TreeNode)
            MyBase.New(node)
            IDTerm = node.GetTerm("id", False)
            PathTerm = node.GetTerm("path", False)
            NameTerm = node.GetTerm("name", False)
            ValueTerm = node.GetTerm("value", False)
            If IDTerm Is Nothing Then
                ID = node.GetID()
            End If
            ' The literal path and value are read only when the node reports having them, so
            ' otherwise they stay Nothing.
            If PathTerm Is Nothing AndAlso node.HasPath() Then
                Path = node.GetPath()
            End If
            If NameTerm Is Nothing Then
                Name = node.GetString("name", Nothing)
            End If
            If ValueTerm Is Nothing AndAlso node.HasValue Then
                Value = node.GetStringValue()
            End If
        End Sub

        Protected Function GetContent(ByVal ctx As Context) As Object
            Dim xmlValue As String = GetValue(ctx)
            Dim content As Object
            Try
                ' A value that parses as an XML element becomes an XElement, so "<a/>" yields an
                ' element. Anything else is kept as the raw string: "a<b" stays text, and Nothing
                ' stays Nothing because Parse throws and the Catch keeps the original value.
                content = XElement.Parse(xmlValue)
            Catch ex As Exception
                content = xmlValue
            End Try
            Dim elementName As String = GetName(ctx)
            ' Without a name, the content is returned unwrapped. With name "item" and value "x",
            ' the result is <item>x</item>.
            If String.IsNullOrWhiteSpace(elementName) Then
                Return content
            End If
            Dim element As New XElement(elementName)
            If content IsNot Nothing Then
                element.Add(content)
            End If
            Return element
        End Function

        Protected Function GetName(ByVal ctx As Context) As String
            If NameTerm Is Nothing Then
                Return Name
            End If
            Return NameTerm.GetString(ctx)
        End Function

        Protected Function GetParent(ByVal ctx As Context) As XElement
            Dim root As XElement = GetRoot(ctx)
            If root Is Nothing Then Return Nothing
            Dim xpath As String = GetPath(ctx)
            If String.IsNullOrWhiteSpace(xpath) Then
                Return root
            End If
            ' XPathSelectElement returns the first matching element, or Nothing when none matches,
            ' and callers treat Nothing as nothing to do.
            Return root.XPathSelectElement(xpath)
        End Function

        Protected Function GetPath(ByVal ctx As Context) As String
            If PathTerm Is Nothing Then
                Return Path
            End If
            Return PathTerm.GetString(ctx)
        End Function

        Protected Function GetRoot(ByVal ctx As Context) As XElement
            ' The context resolves the document from the literal id or the id term, whichever this
            ' action holds.
            Return ctx.XElements.GetElement(Node, ID, IDTerm)
        End Function

        Protected Function GetValue(ByVal ctx As Context) As String
            If ValueTerm Is Nothing Then
                Return Value
            End If
            Return ValueTerm.GetString(ctx)
        End Function


    End Class

    ' ReSharper restore MemberCanBeInternal
End Namespace
