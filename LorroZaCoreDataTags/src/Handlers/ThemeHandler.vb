Imports ct = LorroZa.Core.Themes
Imports st = LorroZa.Services.Themes

Namespace Handlers
	''' <summary>the data tags handler for themes</summary>
	Friend NotInheritable Class ThemeHandler
		Inherits DataTagHandler(Of ThemeHandler)

#Region " Handler Properties "

		''' <summary>the list of handled tag keys</summary>
		Protected Overrides ReadOnly Property Keys As IEnumerable(Of String)
			Get
				Return {"theme"}
			End Get
		End Property

#End Region

#Region " Methods "

		''' <summary>gets the requested data</summary>
		''' <remarks>fetch methods are expected to either return a value or throw an exception</remarks>
		Public Overrides Function GetData(path As DataTagPath) As Object
			Select Case path.GetNextKey()
				Case "color" : Return GetColor(path)
				' This is always passed through FormatBoolean, with "True,False", whether or not a
				' format is given.
				Case "dark", "isdark", "is-dark" : Return FormatBoolean(path, IsDark(path), "True,False")
				Case Else
					Throw UnknownKey(path)
			End Select
		End Function

		Private Function GetColor(path As DataTagPath) As String
			Dim colorID = path.GetNextKey()
			Dim color As ct.ThemeColor = Nothing
			If Not TryGetColor(colorID, color) Then
				Throw New DataTagException(DataTagError.InvalidObjectID, path.URL, "Invalid color ID.")
			End If
			' Colours come back as a CSS custom property reference. For example, a UniqueID of
			' "primary" gives "var(--primary)".
			Return String.Format("var(--{0})", color.UniqueID)
		End Function

		Private Function TryGetColor(colorID As String, ByRef color As ct.ThemeColor) As Boolean
			' Sets are searched in this order: theme, branding, system, custom. The first match
			' wins, so an ID present in several sets resolves to the earliest.
			If ct.ThemeColors.GetThemeColors().TryGetValue(colorID, color) Then Return True

			If ct.ThemeColors.GetBrandingColors().TryGetValue(colorID, color) Then Return True

			If ct.ThemeColors.GetSystemColors().TryGetValue(colorID, color) Then Return True

			SyncLock ct.ThemeColors.Lock
				' The prefix is stripped only for the custom lookup and ignores case, so
				' "veldemex-custom-7" looks up "7". Custom colours are only read while
				' ThemeColors.Lock is held.
				If colorID.StartsWith("veldemex-custom-", StringComparison.OrdinalIgnoreCase) Then
					colorID = colorID.Substring("veldemex-custom-".Length)
				End If
				If ct.ThemeColors.GetCustomColors().TryGetValue(colorID, color) Then Return True
			End SyncLock

			Return False
		End Function

		Private Function IsDark(path As DataTagPath) As Boolean
			' The default theme scope is always used. Nothing in the path changes which theme is
			' checked.
			Return ct.CurrentTheme.GetTheme(st.ThemeScope.Hub, Nothing).IsDark
		End Function

#End Region

	End Class
End Namespace
