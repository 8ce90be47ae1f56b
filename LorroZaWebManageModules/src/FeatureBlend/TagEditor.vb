' Configures the client-side tag editor. Both constructors set the script name, and the Boolean
' overload also records whether wildcards are allowed, which otherwise stays False.
Imports System.ComponentModel.DataAnnotations

Namespace FeatureBlend
	Public Class TagEditor
		Inherits Modules.FeatureSets.ExpressionEditor

		Private _AllowWildcards As Boolean

		Public Sub New()
			Script = "PDJS.Shared.Features.Editors.TagEditor"
		End Sub

		Public Sub New(ByVal allowWildcards As Boolean)
			Me.New()
			Me.AllowWildcards = allowWildcards
		End Sub

		Public Property AllowWildcards() As Boolean
			Get
				Return _AllowWildcards
			End Get
			Set(ByVal value As Boolean)
				_AllowWildcards = value
			End Set
		End Property
	End Class
End Namespace
