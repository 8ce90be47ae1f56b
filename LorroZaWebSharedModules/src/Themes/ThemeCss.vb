' Turns theme data from the theme service into CSS custom-property blocks for a scope, and bundles
' that CSS with the theme's dark flag and editor setting. GetAppliedTheme and GetCss both reach
' the service through GetTheme. Any service error is raised through RuleViolationManager.Throw
' before the data is used. FormatThemeColors then writes one declaration per color. All members
' are Shared and use the single service client held in a shared field.
Option Strict On
Imports System
Imports System.Web
Imports System.Web.Mvc
Imports System.ComponentModel.DataAnnotations
Imports System.Linq
Imports System.Text
Imports Sydatra.Data.Entities
Imports Sydatra.Data.NHibernate
Imports LorroZa.Services.Themes

Namespace Themes
#Region " Class - Theme Css "

    Public Class ThemeCss

#Region " Fields "

        ''' <summary>
        ''' Created once, when the class is first used, and then reused by every call.
        ''' </summary>
        Private Shared _themeService As IThemeService = New ThemeServiceClient

#End Region

#Region " Methods - Set "

        Public Shared Sub SwitchTheme(ByVal scope As ThemeScope, ByVal themeId As Guid?)

            Dim response = _themeService.SetTheme(scope, themeId)

            If response.HasError Then
                RuleViolationManager.Throw(response.Error)

            End If

        End Sub

#End Region


        Public Shared Function GetAppliedTheme(scope As ThemeScope, themeId As Guid?) As AppliedThemeUIO
            Dim request As New GetThemeRequest With {.Scope = scope, .ThemeID = themeId}
            Dim response = _themeService.GetTheme(request)

            If response.HasError Then
                RuleViolationManager.Throw(response.Error)
            End If

            ' GetCss fetches the same theme again through GetTheme, so building an applied theme
            ' makes two service requests.
            Return New AppliedThemeUIO With {
                .Css = GetCss(scope, themeId),
                .IsDark = response.Data.IsDark,
                .EditorTheme = response.Data.EditorTheme
            }
        End Function

        Public Shared Function GetCss(scope As ThemeScope, themeId As Guid?) As String
            Dim css As String = GetFormattedThemeColors(scope, themeId)


            ' Select Case True runs the first branch whose condition holds; doubled braces in each
            ' format string become literal CSS braces around the declarations.
            Select Case True
                Case scope = ThemeScope.Canvas
                    Return String.Format(".-canvasjs-surface, .-theme-canvas {{{0}}}", css)
                Case scope = ThemeScope.Hub
                    Return String.Format(":root, .-theme-hub {{{0}}}", css)
                Case scope = ThemeScope.Manage
                    ' Manage output has two rule blocks: the requested theme under :root and
                    ' .-theme-manage, and the Hub theme, fetched with no theme id, under
                    ' .-theme-hub.
                    Return String.Format(":root, .-theme-manage  {{{0}}} .-theme-hub {{{1}}}", css, GetFormattedThemeColors(ThemeScope.Hub))
                Case scope = ThemeScope.Designer
                    Return String.Format(".-theme-designer {{{0}}}", css)
                Case Else
                    Return String.Empty
            End Select

        End Function

        Private Shared Function GetFormattedThemeColors(scope As ThemeScope, Optional themeId As Guid? = Nothing) As String
            Return FormatThemeColors(GetTheme(scope, themeId))
        End Function


        Private Shared Function FormatThemeColors(theme As ThemeDTO) As String
            Dim css As New StringBuilder

            For Each color As String In theme.Colors.Keys
                Dim themeColor = theme.Colors(color)

                ' Example: a color with ID primary and VarValue #336699 gives the line "--primary:
                ' #336699;" followed by a newline.
                css.Append(String.Format("--{0}: {1};{2}", themeColor.ID, themeColor.VarValue, vbNewLine))
            Next

            Return css.ToString
        End Function

        Private Shared Function GetTheme(scope As ThemeScope, themeId As Guid?) As ThemeDTO
            Dim request As New GetThemeRequest With {.Scope = scope, .ThemeID = themeId}
            Dim theme = _themeService.GetTheme(request)

            If theme.HasError Then
                RuleViolationManager.Throw(theme.Error)
            End If

            Return theme.Data
        End Function

    End Class
#End Region
End Namespace
