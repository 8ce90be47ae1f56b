' Base for columns that store an INT reference to another table. Each column owns a View, which
' Persist creates after the base save if none is set yet.
Imports NHibernate

Imports Sydatra.Data.Audit
Imports Sydatra.Data.Entities

Imports LorroZa.Core.Queries

Namespace Extensions

	Public MustInherit Class ReferenceColumn
		Inherits ExtensionColumn

		Private _view As View

		<Auditable("viewId")> _
		Public Overridable Property View As View
			Get
				Return _view
			End Get
			Protected Set(ByVal value As View)
				_view = value
			End Set
		End Property

		Protected Sub New()
		End Sub

		Protected Sub New(ByVal columnType As ExtensionColumnType, ByVal name As String, ByVal desc As String)
			MyBase.New(columnType, name, desc)
		End Sub

		Public Overrides Sub Persist()
			MyBase.Persist()
			' A column that already has a View keeps it, so repeated Persist calls create no
			' further view.
			If View Is Nothing Then
				View = View.CreateSystemView(ColumnType.ViewCustomID, ColumnType.Name, False)
			End If
		End Sub

		Protected Friend Overrides Function GetColumnSQL() As String
			Return "INT"
		End Function

	End Class

End Namespace
