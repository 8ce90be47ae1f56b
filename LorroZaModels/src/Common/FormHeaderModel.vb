' Plain holder for a form header's icon, name and description; the second constructor leaves an
' omitted description or icon as Nothing.
Namespace Common
    Public Class FormHeaderModel
		Public Property Icon() As String
		Public Property Name() As String
		Public Property Description() As String

		Public Sub New()

		End Sub

		Public Sub New(ByVal name As String, Optional ByVal description As String = Nothing, Optional ByVal icon As String = Nothing)
			Me.Icon = icon
			Me.Name = name
			Me.Description = description
		End Sub
	End Class
End Namespace
