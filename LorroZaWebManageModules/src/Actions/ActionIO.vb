Imports System.ComponentModel.DataAnnotations

Imports LorroZa.Web.UI.FeatureSets

Namespace Actions

  ''' <summary>
  ''' Represents a action that a user can perform for multiple queries
  ''' </summary>
  Public Class ActionUIO

#Region "Properties"
    Public Property Id As String
    Public Property PluginId As String

    ''' <summary>
    ''' Starts as an empty list so callers can count and index it without a null check.
    ''' </summary>
    Public Property Parameters As List(Of ActionParameter) = New List(Of ActionParameter)


#End Region

  End Class

#Region "Utility Classes"

  Public Class ActionParameter

    Public Property Name As String

    Public Property Text As String

    Public Property Type As Integer

    Public Property Value As Object

  End Class

#End Region


End Namespace
