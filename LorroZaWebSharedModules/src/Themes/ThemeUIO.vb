' Data holder for a full theme: descriptive fields, state flags, its color set and a list of
' swatch strings, with a list type that groups themes.
Option Strict On
Imports System.Collections.Generic
Imports System.Web.Mvc
Imports Sydatra.Data.Entities
Imports Sydatra.Data.NHibernate

Namespace Themes
#Region " Class - Theme UIO "

    Public Class ThemeUIO

#Region " Accessors "

        Public Property Id As String
        Public Property Name As String
        Public Property Description As String
        Public Property EditorTheme As String
        Public Property IsBuiltIn As Boolean
        Public Property IsDefault As Boolean
        Public Property IsEnabled As Boolean
        Public Property IsDark As Boolean
        Public Property IsExtended As Boolean
        ''' <summary>
        ''' Colors and Swatches start as empty collections, so a new instance can be filled without
        ''' a null check; Colors keys ignore case.
        ''' </summary>
        Public Property Colors As New ThemeColorCollectionUIO
        Public Property Swatches As New List(Of String)

#End Region

    End Class

    Public Class ThemeCollectionUIO : Inherits List(Of ThemeUIO)

    End Class

#End Region
End Namespace
