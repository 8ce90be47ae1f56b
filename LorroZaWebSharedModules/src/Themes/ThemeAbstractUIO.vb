' Small theme summary: its Guid id, an editor setting and whether the theme is dark.
Option Strict On
Imports System.Web.Mvc
Imports System.ComponentModel.DataAnnotations
Imports Sydatra.Data.Entities

Namespace Themes
    Public Class ThemeAbstractUIO
        Public Property Id As Guid
        Public Property Editor As String
        Public Property IsDark As Boolean
    End Class
End Namespace
