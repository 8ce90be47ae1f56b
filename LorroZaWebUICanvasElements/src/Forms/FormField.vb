' Base for input fields that sets a 300 width and a 50 by 50 minimum size, and adds a default
' label, label color and required flag.
Namespace Forms
    Public Class FormField
        Inherits FormElement

        Public Sub New()
            Width = 300
            MinHeight = 50
            MinWidth = 50
        End Sub

        Public Property DefaultLabel As String

        <MapsToAttribute>
        Public Property LabelColor As String

        Public Property IsRequired As Boolean

    End Class


End Namespace
