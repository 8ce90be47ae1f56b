' Plain data holders for one custom color with separate dark and light values, plus a list type
' that groups them; nothing here holds logic beyond storage.
Option Strict On
Imports System.Web.Mvc
Imports System.Collections.Generic
Imports System.ComponentModel.DataAnnotations
Imports Sydatra.Data.Entities

Namespace Themes
#Region " Class - Custom Colors UIO "

    Public Class CustomColorUIO
#Region " Constructors "

        Public Sub New()
            'do nothing
        End Sub

#End Region

#Region " Properties "

        Public Property Id As String
        Public Property Name As String

        ''' <summary>
        ''' AllowHtml lets MVC model binding accept markup in Description instead of request
        ''' validation rejecting it.
        ''' </summary>
        <AllowHtmlAttribute()> _
        Public Property Description As String

        Public Property DarkValue As String
        Public Property LightValue As String

#End Region

#Region " Presentation Logic "

        Public Property UniqueName As String

#End Region
    End Class

    Public NotInheritable Class CustomColorCollectionUIO : Inherits List(Of CustomColorUIO)

    End Class

#End Region
End Namespace
