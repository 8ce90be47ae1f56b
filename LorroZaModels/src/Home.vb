' Builds the home page model from system settings: a URL, or markup when no URL is set. Either one
' passes through the data tag service before use.
Imports LorroZa.Web
Imports LorroZa.Services.Settings
Imports System.Web
Imports Sydatra.Services.Settings
Imports Sydatra.Services
Imports LorroZa.Models.Framework
Imports LorroZa.Services.DataTags

Public Class Home
    Inherits FrameworkPage

#Region "Constructor"

    Public Sub New()
        Me.URL = GetSetting("web.ui.form.home.url")

        ' The choice is made on the raw setting, before tag replacement, so a URL whose tags
        ' resolve to blank still skips markup.
        If Me.UseMarkup = False Then
            Me.URL = ReplaceTags(Me.URL)
            Return
        End If

        Me.Markup = GetSetting("web.ui.form.home.markup")
        Me.Markup = ReplaceTags(Me.Markup)
    End Sub

#End Region

#Region "Properties"

    Public Property Markup As String

    Public Property URL As String

    Public ReadOnly Property UseMarkup As Boolean
        Get
            Return String.IsNullOrWhiteSpace(Me.URL)
        End Get
    End Property

#End Region

#Region "Methods"

    Private Function GetSetting(ByVal id As String) As String
        Dim response As ServiceResponse(Of String) = DirectCast(New SettingServiceClient(), ISettingService).GetString(id)

        ' A failed lookup is reported through RuleViolationManager, naming the setting id.
        If response.HasError Then RuleViolationManager.Throw("System Setting '{0}' does not exist.", id)

        Return response.Data
    End Function

    Private Function ReplaceTags(ByVal text As String) As String
        ' Blank text is returned as is, without calling the tag service.
        If String.IsNullOrWhiteSpace(text) Then Return text

        Dim response As ServiceResponse(Of String) = DirectCast(New DataTagServiceClient(), IDataTagService).ReplaceTags(New DataTagRequest() With {.Text = text})

        If response.HasError Then RuleViolationManager.Throw("Data tags in '{0}' could not be replaced.", text)

        Return response.Data
    End Function

#End Region

End Class
