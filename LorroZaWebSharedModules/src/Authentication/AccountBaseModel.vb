' Base model for the account pages. Constructing one asks the framework service for the login
' theme and maps the reply onto a LoginThemeUIO. When the theme names a background image, the
' image file is read through the resource manager and kept as a Base64 string. BackColor and
' ForeColor read straight from that theme, and every derived page model inherits this loading.
Imports LorroZa.Web.Shared.Modules.Framework
Imports LorroZa.Web.Shared.Modules.Resources
Imports LorroZa.Services.Framework
Imports System.Convert
Imports AutoMapper

Namespace Authentication
    Public Class AccountBaseModel
        ''' <summary>
        ''' Starts as a new, empty theme so the colour properties and Populate have an object to
        ''' read even when the service returns an error.
        ''' </summary>
        Private m_theme As New LoginThemeUIO
        Private m_backgroundImage As String

        Public Sub New()
            ' Runs a service call, and possibly a file read, on every construction, including each
            ' derived model's.
            Me.Populate()
        End Sub

        Public ReadOnly Property ApplicationName As String
            Get
                Return Client.Shared.ClientEnvironment.ApplicationName
            End Get
        End Property

        Public ReadOnly Property BackColor As String
            Get
                Return Me.Theme.BackgroundColor
            End Get
        End Property

        Public ReadOnly Property ForeColor As String
            Get
                Return Me.Theme.TextColor
            End Get
        End Property

        Private ReadOnly Property Theme As LoginThemeUIO
            Get
                Return Me.m_theme
            End Get
        End Property

        Public Function GetBackGroundImage() As String
            Return Me.m_backgroundImage
        End Function

        Private Sub Populate()
            Me.EnsureTheme()

            Dim img As Byte() = Nothing

            If Not String.IsNullOrEmpty(Me.Theme.BackgroundImage) Then
                ' Removes every "/Resources" occurrence from the stored path before the lookup, so
                ' "/Resources/img/bg.png" becomes "/img/bg.png". The theme object itself keeps the
                ' shortened path.
                Me.Theme.BackgroundImage = Me.Theme.BackgroundImage.Replace("/Resources", "")
                img = ResourceManager.GetFile(Me.Theme.BackgroundImage)
            End If

            ' img stays Nothing when the theme has no image path or the lookup yields nothing, and
            ' then GetBackGroundImage returns Nothing.
            If img IsNot Nothing Then
                Me.m_backgroundImage = ToBase64String(img)
            End If
        End Sub

        Private Sub EnsureTheme()
            Dim service As IFrameworkService = New FrameworkServiceClient
            Dim response As Sydatra.Services.ServiceResponse(Of LoginThemeDTO) = service.LoadLoginTheme()

            ' On error the empty theme from the field initializer is kept rather than replaced.
            If Not response.HasError Then
                Me.m_theme = Mapper.Map(Of LoginThemeUIO)(response.Data)
            End If
        End Sub

    End Class
End Namespace
