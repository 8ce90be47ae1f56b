' Plain style holders for a button. ButtonStyles keeps the base colors, the gradient and the
' corner radius, plus one ActionStyles for each of the focus, hover, active and inactive states.
' Each new instance creates all four state objects, so none of them is Nothing.
Namespace Common
    Public Class ButtonStyles
        Public Property BorderRadius As String
        Public Property BackColor As String
        Public Property BackColorGradient As String
        Public Property BorderColor As String
        Public Property TextColor As String
        Public Property Focus As ActionStyles = New ActionStyles()
        Public Property Hover As ActionStyles = New ActionStyles()
        Public Property Active As ActionStyles = New ActionStyles()
        Public Property Inactive As ActionStyles = New ActionStyles()
    End Class

    Public Class ActionStyles
        Public Property BackColor As String
        Public Property BackColorGradient As String
        Public Property BorderColor As String
        Public Property TextColor As String
    End Class
End Namespace
