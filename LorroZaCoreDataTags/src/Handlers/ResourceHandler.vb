' Renders text resources as data-tag output. With no further segment it fetches the resource named
' by the path's value and checks that it is a text file. It then runs tag replacement over the
' text, with the URL parameters pushed as local variables. Otherwise the next segment goes to the
' base GetData; the local-variable handler is registered in the constructor.
Imports System
Imports System.Collections.Generic
Imports System.IO
Imports LorroZa.Core.Resources

Namespace Handlers

	Friend NotInheritable Class ResourceHandler
		Inherits DataTagHandler(Of ResourceHandler)

		Protected Overrides ReadOnly Property Keys() As IEnumerable(Of String)
			Get
				Return {"res", "resource"}
			End Get
		End Property

		Public Sub New()
			Register(DataTagHandler(Of LocalVariableHandler).Instance)
		End Sub

		Public Overrides Function GetData(ByVal path As DataTagPath) As Object
			If Not path.HasNext() Then
				Return GetContent(path)
			End If

			path = path.GetNext()

			Return MyBase.GetData(path)
		End Function

		Private Function GetContent(ByVal path As DataTagPath) As String
			Dim res As Resource = GetResource(path)
			Dim variables As LocalVariables = GetVariables(path)

			Try
				' Variables are pushed before replacement so that tags in the content can read
				' them. They are popped in Finally, so the session stack is restored even if
				' replacement throws.
				path.Session.PushVariables(variables)

				Dim content As String = res.GetStringContent()
				Return path.Session.ReplaceTags(content, path.EntID, path.RowID, Nothing)
			Finally
				path.Session.PopVariables()
			End Try
		End Function

		Private Function GetResource(ByVal path As DataTagPath) As Resource
			Dim respath As String = GetResourcePath(path)
			Return path.Session.GetResource(respath,
				Function(target)
					If target Is Nothing Then
						Throw New DataTagException(DataTagError.ObjectNotFound, path.URL, "Resource not found.")
					End If
					If target.IsFolder Then
						Throw New DataTagException(DataTagError.InvalidObjectID, path.URL, "Resource path must refer to a file.")
					End If
					If Not target.IsTextFile Then
						Throw New DataTagException(DataTagError.InvalidObjectID, path.URL, "Resource extension not supported: {0}", target.Extension)
					End If
					Return True
				End Function)
		End Function

		Private Function GetResourcePath(ByVal path As DataTagPath) As String
			If String.IsNullOrWhiteSpace(path.Value) Then
				Throw New DataTagException(DataTagError.MissingObjectID, path.URL, "Resource path must be specified.")
			End If

			' Backslashes become slashes and a leading slash is added, so "img\a.txt" becomes
			' "/img/a.txt".
			Dim respath As String = path.Value.Replace("\"c, "/"c)
			If Not respath.StartsWith("/") Then
				respath = "/" & respath
			End If

			Return respath
		End Function

		Private Function GetVariables(ByVal path As DataTagPath) As LocalVariables
			Dim variables As New LocalVariables()
			For Each key As String In path.URL.Keys
				Dim value As String = path.URL.Parameter(key, Nothing)
				' A value wrapped in braces, such as "{x}", has the braces stripped and "x"
				' evaluated through GetString against the current entity and row. Other values,
				' including blank ones, are stored unchanged.
				If Not String.IsNullOrWhiteSpace(value) AndAlso value.StartsWith("{") AndAlso value.EndsWith("}") Then
					value = value.Substring(1, value.Length - 2)
					value = path.Session.GetString(value, path.EntID, path.RowID, False, Nothing)
				End If
				variables.SetValue(key, value)
			Next
			Return variables
		End Function

	End Class

End Namespace
