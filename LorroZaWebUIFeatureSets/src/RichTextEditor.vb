' Configures a macro editor for rich text and stores its view and theme choices as lowercase
' strings. Every constructor chains to the primary-value constructor, which sets the script name.
' The enum arguments are then converted by two mapping functions. Any enum value that is not
' matched explicitly falls back to "both" or "none".
Imports System

Public Class RichTextEditor
    Inherits MacroEditor

    Public Sub New(Optional primaryValue As String = "content")
        Me.PrimaryValue = primaryValue
        Me.Script = "LorroZa.Web.UI.FeatureSets.Editors.Macro.RichTextEditor"
    End Sub

    Public Sub New(views As RichTextEditorViews)
        ' Chains to the primary-value constructor with "content", so PrimaryValue and Script are
        ' set before Views is converted.
        Me.New("content")
        Me.Views = ConvertViews(views)
    End Sub

    Public Sub New(textTheme As RichTextEditorTheme, htmlTheme As RichTextEditorTheme)
        Me.New("content")
        Me.HtmlTheme = ConvertTheme(htmlTheme)
        Me.TextTheme = ConvertTheme(textTheme)
    End Sub

    Public Sub New(primaryValue As String, views As RichTextEditorViews)
        Me.New(primaryValue)
        Me.Views = ConvertViews(views)
    End Sub

    Public Sub New(primaryValue As String, textTheme As RichTextEditorTheme, htmlTheme As RichTextEditorTheme)
        Me.New(primaryValue)
        Me.HtmlTheme = ConvertTheme(htmlTheme)
        Me.TextTheme = ConvertTheme(textTheme)
    End Sub

    Public Sub New(primaryValue As String, views As RichTextEditorViews, textTheme As RichTextEditorTheme, htmlTheme As RichTextEditorTheme)
        Me.New(primaryValue)
        Me.Views = ConvertViews(views)
        Me.HtmlTheme = ConvertTheme(htmlTheme)
        Me.TextTheme = ConvertTheme(textTheme)
    End Sub

    Public Property [TextStyle] As RichTextEditorStyle

    Public Property Views As String

    Public Property HtmlTheme As String

    Public Property TextTheme As String

    ''' <summary>
    ''' Only html and text map to their own names; any other value yields "both".
    ''' </summary>
    Private Function ConvertViews(views As RichTextEditorViews) As String
        Select Case views
            Case RichTextEditorViews.html : Return "html"
            Case RichTextEditorViews.text : Return "text"
            Case Else : Return "both"
        End Select
    End Function

    ''' <summary>
    ''' Any value other than hub or manage, including an undefined integer cast to the enum, yields
    ''' "none".
    ''' </summary>
    Private Function ConvertTheme(theme As RichTextEditorTheme) As String
        Select Case theme
            Case RichTextEditorTheme.hub : Return "hub"
            Case RichTextEditorTheme.manage : Return "manage"
            Case Else : Return "none"
        End Select
    End Function

End Class
