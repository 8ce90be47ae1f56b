' Form models for the account pages: login, registration, password change, reset request and
' reset, and a message page. Each inherits AccountBaseModel, so constructing any of them loads the
' login theme and background image. Data-annotation attributes declare the required fields, the
' 50-character limit on user names and the email format checks.
Imports System.ComponentModel.DataAnnotations
Imports Sydatra.Client.Environment

Namespace Authentication
    Public Class LoginModel
        Inherits AccountBaseModel

        <Required, Display(Name:="User Name"), StringLength(50)>
        Public Property UserName As String
        <Required>
        Public Property Password As String
    End Class

    ''' <summary>
    ''' Has no parameterless constructor, so it must be created with a message, and optionally a
    ''' name.
    ''' </summary>
    Public Class MessageModel
        Inherits AccountBaseModel

        Public Sub New(message As String)
            Me.Message = message
        End Sub

        Public Sub New(name As String, message As String)
            Me.Name = name
            Me.Message = message
        End Sub

        Public Property Message As String
        Public Property Name As String

        ''' <summary>
        ''' Read live from ClientEnvironment on each access rather than stored in the model.
        ''' </summary>
        Public ReadOnly Property AuthMode As ClientEnvironment.AuthenticationModes
            Get
                Return ClientEnvironment.AuthenticationMode
            End Get
        End Property
    End Class

    ''' <summary>
    ''' The three credential fields are required, while Description carries no validation attribute.
    ''' </summary>
    Public Class PasswordChangeModel
        Inherits AccountBaseModel

        <Required, Display(Name:="User Name")>
        Public Property Username As String

        <Required, Display(Name:="Old Password")>
        Public Property OldPassword As String

        <Required, Display(Name:="New Password")>
        Public Property NewPassword As String
        Public Property Description As String
    End Class

    ''' <summary>
    ''' Code is not marked Required, so validation passes without it and only NewPassword is
    ''' enforced.
    ''' </summary>
    Public Class PasswordResetModel
        Inherits AccountBaseModel

        Public Property Code As String
        <Required, Display(Name:="New Password")>
        Public Property NewPassword As String

        Public Property Description As String
    End Class

    ''' <summary>
    ''' Success starts False.
    ''' </summary>
    Public Class PasswordResetRequestModel
        Inherits AccountBaseModel

        <Required, Display(Name:="Email Address"), EmailAddress>
        Public Property EmailAddress As String

        Public Property Success As Boolean = False

    End Class

    ''' <summary>
    ''' UserName has a 50-character limit, while Password has no length limit here.
    ''' </summary>
    Public Class RegisterModel
        Inherits AccountBaseModel

        <Required, Display(Name:="User Name"), StringLength(50)>
        Public Property UserName As String

        <Required>
        Public Property Password As String

        <Required, Display(Name:="Email Address"), EmailAddress>
        Public Property EmailAddress As String
    End Class

End Namespace
