' Data holder for one theme color: its identity and names, its category and group, flags for
' theming, transparency, assignment, custom and required status, its value, and three Var fields.
Imports System.ComponentModel.DataAnnotations
Imports System.Web.Mvc
Imports Sydatra.Data.Entities

Namespace Themes
    Public Class ThemeColorUIO
#Region " Accessors "

        Public Property Id As String
        Public Property Name As String

        Public Property UniqueName As String


        Public Property Category As String
        Public Property Group As String

        ''' <summary>
        ''' AllowHtml lets MVC model binding accept markup in Description instead of request
        ''' validation rejecting it.
        ''' </summary>
        <AllowHtmlAttribute()> _
        Public Property Description As String

        Public Property AllowTheme As Boolean
        Public Property AllowTransparent As Boolean
        Public Property IsAssignable As Boolean
        Public Property IsCustom As Boolean
        Public Property IsRequired As Boolean
        Public Property Value As String

        Public Property VarId As String
        Public Property VarValue As String
        Public Property VarRef As String

#End Region
    End Class
End Namespace
