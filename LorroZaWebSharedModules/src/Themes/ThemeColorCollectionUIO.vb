' Keyed set of ThemeColorUIO entries, used as the Colors of a ThemeUIO.
Imports System.Collections.Generic
Imports System.ComponentModel.DataAnnotations
Imports System.Web.Mvc
Imports Sydatra.Data.Entities

Namespace Themes
#Region " Class - Theme Color Collection "


    Public Class ThemeColorCollectionUIO : Inherits Dictionary(Of String, ThemeColorUIO)
#Region " Constructors "

        Public Sub New()
            ' Keys compare ordinally and ignore case, so "Primary" and "primary" name the same
            ' entry, and adding both throws.
            MyBase.New(StringComparer.OrdinalIgnoreCase)
        End Sub

#End Region

    End Class

#End Region
End Namespace
