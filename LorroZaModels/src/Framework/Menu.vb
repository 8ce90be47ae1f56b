' Defines a menu tree and HTML style helpers for rendering it. A Menu owns a collection of
' top-level items. Each MenuItem owns a child collection and a link collection, both created with
' the item as their parent, so items added through a child collection point back to the item that
' owns it. GetCategory walks those parent links to inherit a category. The MenuHelper extensions
' turn an item's icon, links and width into inline CSS strings.
Imports System.Collections.Generic
Imports System.Runtime.CompilerServices
Imports System.Web.Mvc
Imports LorroZa.Core.Security
Imports Sydatra.Client.Environment
Imports LorroZa.Models.Framework

Namespace Framework
    Public Class Menu

        Public Sub New(Optional isComposite As Boolean = False)
            Me.IsComposite = isComposite
        End Sub

        ''' <summary>
        ''' Tells the framework if this menu contains other menus.
        ''' </summary>
        Public Property IsComposite As Boolean

        ''' <summary>
        ''' This collection is created without a parent, so items added here report Parent as
        ''' Nothing and end the GetCategory walk.
        ''' </summary>
        Public Property Items As New MenuItemCollection

    End Class

    Public Class MenuItem

        ''' <summary>
        ''' Set only through the constructor. MenuItemCollection.Add passes the collection's owner
        ''' here, so the parent chain is fixed when the item is created.
        ''' </summary>
        Private _parent As MenuItem

        Public Sub New()
        End Sub

        Public Sub New(ByVal parent As MenuItem)
            _parent = parent
        End Sub

        ''' <summary>
        ''' The items category used when searching menu items.
        ''' </summary>
        Public Property Category As String

        ''' <summary>
        ''' The items value to be posted (if any).
        ''' </summary>
        Public Property Value As String

        ''' <summary>
        ''' The icon $name to display in the item.
        ''' </summary>
        Public Property Icon As String

        ''' <summary>
        ''' The items text.
        ''' </summary>
        Public Property Text As String

        ''' <summary>
        ''' The item description/hint.
        ''' </summary>
        Public Property Description As String

        ''' <summary>
        ''' Indicates if a vertical separator will be placed after the item.
        ''' </summary>
        Public Property HasSeparator As Boolean

        ''' <summary>
        ''' The menu items contained with a parent item.
        ''' </summary>
        Public Property Items As New MenuItemCollection(Me)

        ''' <summary>
        ''' Information links
        ''' </summary>
        Public Property Links As New MenuItemLinkCollection(Me)

        Public Property Width As Integer?

        Public ReadOnly Property Parent As MenuItem
            Get
                Return _parent
            End Get
        End Property

        ''' <summary>
        ''' Walks from this item upward and returns the first Category that is not Nothing, or
        ''' Nothing if none is set along the chain. For example, a grandchild with no category,
        ''' under a child with none, under a top item with "Tools", returns "Tools". An empty string
        ''' counts as set and stops the walk.
        ''' </summary>
        Public Function GetCategory() As String
            Dim cat As String = Nothing
            Dim item As MenuItem = Me

            While item IsNot Nothing
                If item.Category IsNot Nothing Then
                    cat = item.Category
                    Exit While
                Else
                    item = item.Parent
                End If
            End While

            Return cat
        End Function

    End Class

    Public Class MenuItemCollection
        Implements IEnumerable(Of MenuItem)

        Public Sub New()
            MyBase.New()
        End Sub

        Public Sub New(parent As MenuItem)
            MyBase.New()
            Me.Parent = parent
        End Sub

        Public Property Parent As MenuItem

        ''' <summary>
        ''' Items exposes only a read-only wrapper over this list, so its contents change only
        ''' through Add and Clear.
        ''' </summary>
        Private _items As New List(Of MenuItem)

        Public ReadOnly Property Items As ObjectModel.ReadOnlyCollection(Of MenuItem)
            Get
                Return _items.AsReadOnly
            End Get
        End Property


        ''' <summary>
        ''' Builds the item with this collection's Parent as its parent. Value and category default
        ''' to Nothing, and a Nothing category makes GetCategory inherit from the parent.
        ''' </summary>
        Public Function Add(text As String, Optional value As String = Nothing, Optional category As String = Nothing) As MenuItem

            Dim item As New MenuItem(Me.Parent)
            item.Text = text
            item.Value = value
            item.Category = category

            _items.Add(item)

            Return item

        End Function

        Public Sub Clear()
            _items.Clear()
        End Sub

        Public Function GetEnumerator() As IEnumerator(Of MenuItem) Implements IEnumerable(Of MenuItem).GetEnumerator
            Return Items.GetEnumerator
        End Function

        ''' <summary>
        ''' Non-generic enumeration delegates to the generic enumerator, which walks the read-only
        ''' wrapper.
        ''' </summary>
        Public Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Me.GetEnumerator
        End Function
    End Class

    Public Class MenuItemLink

        Public Sub New(text As String, url As String)
            Me.Text = text
            Me.Url = url
        End Sub

        Public Property Text As String

        Public Property Url As String

    End Class

    ''' <summary>
    ''' The Parent is stored here but never handed to the links, since MenuItemLink holds only text
    ''' and url.
    ''' </summary>
    Public Class MenuItemLinkCollection
        Implements IEnumerable(Of MenuItemLink)

        Public Sub New()
            MyBase.New()
        End Sub

        Public Sub New(parent As MenuItem)
            MyBase.New()
            Me.Parent = parent
        End Sub

        Public Property Parent As MenuItem

        Private _items As New List(Of MenuItemLink)

        Public ReadOnly Property Items As ObjectModel.ReadOnlyCollection(Of MenuItemLink)
            Get
                Return _items.AsReadOnly
            End Get
        End Property

        Public Function Add(text As String, url As String) As MenuItemLink
            Dim item As New MenuItemLink(text, url)
            _items.Add(item)
            Return item
        End Function

        Public Function GetEnumerator() As IEnumerator(Of MenuItemLink) Implements IEnumerable(Of MenuItemLink).GetEnumerator
            Return Items.GetEnumerator
        End Function

        Public Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Me.GetEnumerator
        End Function
    End Class

End Namespace

''' <summary>
''' Extension helpers for views that build a semicolon-joined inline style string from a menu item.
''' </summary>
Public Module MenuHelper

    <Extension()>
    Public Function MenuItemTextStyle(html As HtmlHelper, item As MenuItem) As String
        Dim styles As New Generic.Dictionary(Of String, String)

        ' An icon adds a background-image pointing at the icon file under the resolved 24x24 icon
        ' folder, plus a 40px minimum height. With no icon, the result is an empty string.
        If Not String.IsNullOrEmpty(item.Icon) Then
            styles.Add("background-image", String.Format("url({0}/{1})", ClientEnvironment.ResolveUrl("~/application/icons/24x24/"), item.Icon))
            styles.Add("min-height", "40px")
        End If

        Return String.Join(";", styles.Select(Function(style) style.Key & ":" & style.Value).ToArray)
    End Function

    <Extension()>
    Public Function MenuItemStyle(html As HtmlHelper, item As MenuItem) As String
        Dim styles As New Generic.Dictionary(Of String, String)

        ' Count here is the LINQ extension over the enumerable, because the link collection has no
        ' Count property of its own. An item with links gets a default cursor and a transparent
        ' background.
        If item.Links.Count > 0 Then
            styles.Add("cursor", "default")
            styles.Add("background-color", "transparent !important;")
        End If

        ' For example, a Width of 200 adds the pair width:200px, while a Nothing width adds no
        ' width entry.
        If item.Width.HasValue Then
            styles.Add("width", String.Format("{0}px", item.Width.Value))
        End If

        Return String.Join(";", styles.Select(Function(style) style.Key & ":" & style.Value).ToArray)
    End Function

End Module
