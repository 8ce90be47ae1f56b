' Holds the selection-list binding shared by single- and multi-select columns. SetList attaches a
' SelectionList, and subclasses report through InUse whether stored rows still use a given list
' item.
Imports Sydatra.Data.Audit

Namespace Extensions

	Public MustInherit Class ListColumn
		Inherits ExtensionColumn

		Private _list As SelectionList

		Protected Friend MustOverride Function InUse(ByVal item As SelectionListItem) As Boolean

		<Auditable("ListId")> _
		Public Overridable Property SelectionList As SelectionList
			Get
				Return _list
			End Get
			Protected Set(ByVal value As SelectionList)
				_list = value
			End Set
		End Property

		Public Overridable ReadOnly Property IsSingleSelect As Boolean
			Get
				Return False
			End Get
		End Property

		Protected Sub New()
		End Sub

		Protected Sub New(ByVal columnType As ExtensionColumnType, ByVal name As String, ByVal desc As String)
			MyBase.New(columnType, name, desc)
		End Sub

		Public Overridable Function SetList(ByVal selList As SelectionList) As Boolean
			If selList Is Nothing Then Throw New ArgumentNullException("selList")
			' Once the column has a non-zero Id and a list, only the same list, matched by Id, may
			' be set again. Any other list throws.
			If Me.Id <> 0 AndAlso Me.SelectionList IsNot Nothing AndAlso Me.SelectionList.Id <> selList.Id Then Throw New NotSupportedException("The SelectionList cannot be changed!")
			Me.SelectionList = selList
			Return False
		End Function

	End Class

End Namespace
