' Loads and saves the site theme through the framework service. It converts between the service's
' ThemeDTO and the editable ThemeUIO with AutoMapper. Load fetches and maps the theme into
' InnerTarget. Commit runs the base commit, then maps InnerTarget back and sends it to the
' service. Errors that the service reports are raised through RuleViolationManager.
Imports LorroZa.Services.Framework
Imports LorroZa.Web.UI.FeatureSets

Namespace Settings

    Public Class ThemeArbiter
        Inherits Arbiter

        ''' <summary>
        ''' Each arbiter instance creates its own service client when it is constructed.
        ''' </summary>
        Private _frameworkService As IFrameworkService = New FrameworkServiceClient()

        Public Property ID As String = Nothing

        Public Sub New()
            ' TargetType holds the simple name of the DTO type as a string, not a Type object.
            Me.TargetType = GetType(ThemeDTO).Name
        End Sub

        Public Overrides Sub Load()
            MyBase.Load()

            ' GetTheme raises a rule violation when the service reports an error, so the mapper
            ' only receives a loaded theme.
            Dim dto = GetTheme()

            Dim target As ThemeUIO = New ThemeUIO()

            target = AutoMapper.Mapper.Map(Of ThemeUIO)(dto)

            Me.InnerTarget = target
        End Sub

        Public Overrides Sub Commit()
            MyBase.Commit()

            ' Commit relies on Load having filled InnerTarget with a ThemeUIO, because SaveTheme
            ' maps whatever InnerTarget holds.
            SaveTheme(Me.InnerTarget)
        End Sub

        Private Function GetTheme() As ThemeDTO
            Dim result As ThemeDTO = Nothing

            Dim response = _frameworkService.LoadTheme()

            If response.HasError Then
                RuleViolationManager.Throw(response.Error)
            Else
                result = response.Data

            End If

            Return result
        End Function

        Private Sub SaveTheme(ByVal uio As ThemeUIO)
            Dim dto As ThemeDTO = AutoMapper.Mapper.Map(Of ThemeDTO)(uio)

            Dim response = _frameworkService.SaveTheme(dto)

            If response.HasError Then
                RuleViolationManager.Throw(response.Error)
            End If
        End Sub

    End Class

End Namespace
