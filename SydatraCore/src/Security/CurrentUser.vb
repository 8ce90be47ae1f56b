Imports Sydatra.Core.Tasks

Namespace Security

	''' <summary>
	''' Represents a UserName that can be set to a specific name or a system name.
	''' Provides methods to set, get, and reset the UserName.
	''' </summary>
	Public NotInheritable Class CurrentUser
		Implements IDisposable

		''' <summary>
		''' The name of the system user.
		''' </summary>
		Public Const SYSTEM_USER_NAME As String = "SYSTEM"

		''' <summary>
		''' Name in effect before this instance changed it; Dispose puts it back, so instances must
		''' be disposed in reverse order of creation.
		''' </summary>
		Private ReadOnly OldName As String

		''' <summary>
		''' Shared across the whole process and all threads; used only when no task context is
		''' active.
		''' </summary>
		Private Shared UserName As String
		Private Shared UserNameFunc As Func(Of String)


		''' <summary>
		''' Initializes a new instance of the CurrentUser class and sets the UserName to the specified name.
		''' </summary>
		''' <param name="newName">The name to set as the UserName.</param>
		Private Sub New(newName As String)
			' Must be read before SetName overwrites it. Only the stored value is captured, not
			' the fallback, so Nothing is restored when no name was set.
			OldName = GetFixedName()

			SetName(newName)
		End Sub

		''' <summary>
		''' Creates a new instance of the <see cref="CurrentUser"/> class with the system name.
		''' </summary>
		''' <returns>A new instance of the CurrentUser class with the system name.</returns>
		Public Shared Function AsSystem() As CurrentUser
			Return New CurrentUser(SYSTEM_USER_NAME)
		End Function

		''' <summary>
		''' Creates a new instance of the <see cref="CurrentUser"/> class with the specified name.
		''' </summary>
		''' <param name="name">The name of the user.</param>
		''' <returns>A new instance of the <see cref="CurrentUser"/> class.</returns>
		Public Shared Function AsUser(name As String) As CurrentUser
			Return New CurrentUser(name)
		End Function

		''' <summary>
		''' Gets the name of the current user.
		''' </summary>
		''' <returns>
		''' The name of the current user. If a task context exists, returns the username of the task context. 
		''' Otherwise, if a name has been set with <see cref="SetName(String)"/>, returns that name.
		''' If the <see cref="SetNameFunc(Func(Of String))"/> method has been used to set a custom function, returns the value returned by the function. 
		''' If none of these provides a name, returns the username in the format "DomainName\UserName" based on the current operating system settings.
		''' </returns>
		Public Shared Function GetName() As String
			' An active task context always takes precedence over the shared name and the
			' function.
			If TaskContext.IsActive Then
				Return TaskContext.UserName
			End If

			If UserName IsNot Nothing Then
				Return UserName
			End If

			If UserNameFunc IsNot Nothing Then

				Dim name = UserNameFunc.Invoke()

				' A blank result from the function falls through to the operating system name.
				If Not String.IsNullOrWhiteSpace(name) Then
					Return name
				End If

			End If

			Return $"{Environment.UserDomainName}\{Environment.UserName}"
		End Function

		''' <summary>
		''' Sets the username for the current user, in the task context if one is active.
		''' </summary>
		''' <param name="name">The new username.</param>
		Public Shared Sub SetName(name As String)
			' Blank names are stored as Nothing so GetName falls back instead of returning
			' whitespace.
			If String.IsNullOrWhiteSpace(name) Then
				name = Nothing
			End If

			If TaskContext.IsActive Then
				TaskContext.UserName = name
				Return
			End If

			UserName = name
		End Sub

		''' <summary>
		''' Allows to configure how the <see cref="CurrentUser"/> returns the name when there is no active task context.
		''' </summary>
		Public Shared Sub SetNameFunc(func As Func(Of String))
			UserNameFunc = func
		End Sub

		''' <summary>
		''' Sets the UserName to the system name.
		''' </summary>
		Public Shared Sub System()
			SetName(SYSTEM_USER_NAME)
		End Sub

		''' <summary>
		''' Resets the UserName to the previous name.
		''' </summary>
		Private Sub System_IDisposable_Dispose() Implements IDisposable.Dispose
			' Writes to whichever store is active when disposing, which may differ from the one
			' active at construction.
			SetName(OldName)
		End Sub

		Private Function GetFixedName() As String
			' Reads the same store SetName writes to, without the GetName fallbacks.
			Return If(TaskContext.IsActive, TaskContext.UserName, UserName)
		End Function

	End Class

End Namespace
