' Exposes properties of the file held by the current entity context as rule terms, each built from
' a tree node by its own nested Factory. Each term first asks the context for the file through
' GetFile. If there is none, the term yields Nothing, or does nothing when assigning. The
' description and name terms can also be assignment targets. The folder terms can report the
' folder as it was before a move.
Imports Sydatra.Data
Imports Sydatra.Rules
Imports Sydatra.Rules.Internals

Namespace Terms

	Friend NotInheritable Class FileExtensionTerm
		Inherits StringTerm

		Private Sub New(ByVal node As TreeNode)
			MyBase.New(node)
		End Sub

		Public Overrides Function GetString(ByVal ctx As Context) As String
			Dim entityFile = DirectCast(ctx, EntityContext).GetFile(Me.Node)

			If entityFile Is Nothing Then Return Nothing

			Return entityFile.Extension
		End Function

		Friend NotInheritable Class Factory
			Inherits TermFactory

			Friend Sub New()
				MyBase.New({"file-ext"}, 0, 0)
			End Sub

			Public Overrides Function Create(ByVal node As TreeNode) As Term
				Return New FileExtensionTerm(node)
			End Function
		End Class

	End Class

	Friend NotInheritable Class FileDescTerm
		Inherits StringTerm

		Private Sub New(ByVal node As TreeNode)
			MyBase.New(node)
		End Sub

		''' <summary>
		''' Evaluates the right-hand term in the same context. A null, empty or whitespace-only
		''' result clears the description to Nothing instead of storing blanks.
		''' </summary>
		Public Overrides Sub AssignTo(ByVal ctx As Context, ByVal that As Term)
			Dim entityFile = DirectCast(ctx, EntityContext).GetFile(Me.Node)

			If entityFile Is Nothing Then Return

			Dim desc = that.GetString(ctx)

			If Not String.IsNullOrWhiteSpace(desc) Then
				entityFile.Description = desc
			Else
				entityFile.Description = Nothing
			End If
		End Sub

		Public Overrides Function GetString(ByVal ctx As Context) As String
			Dim entityFile = DirectCast(ctx, EntityContext).GetFile(Me.Node)

			If entityFile Is Nothing Then Return Nothing

			Return entityFile.Description
		End Function

		Friend NotInheritable Class Factory
			Inherits TermFactory

			Friend Sub New()
				MyBase.New({"file-desc"}, 0, 0)
			End Sub

			Public Overrides Function Create(ByVal node As TreeNode) As Term
				Return New FileDescTerm(node)
			End Function
		End Class

	End Class

	Friend NotInheritable Class FileFolderTerm
		Inherits StringTerm

		''' <summary>
		''' Read from the node; it asks for the folder as it was before a move instead of the
		''' current one.
		''' </summary>
		Private ReadOnly OldValue As Boolean

		Private Sub New(ByVal node As TreeNode)
			MyBase.New(node)

			Me.OldValue = node.UseOldValue()
		End Sub

		Public Overrides Function GetString(ByVal ctx As Context) As String
			Dim entityFile = DirectCast(ctx, EntityContext).GetFile(Me.Node)

			If entityFile Is Nothing Then Return Nothing

			' The previous folder is used only when the folder has changed; with OldValue set but
			' no move, the current folder is returned. A null folder on either side gives Nothing
			' through the ?. operator.
			If Me.OldValue AndAlso entityFile.HasFolderChanged Then
				Return entityFile.PreviousFolder?.CustomID
			End If

			Return entityFile.Folder?.CustomID
		End Function

		Friend NotInheritable Class Factory
			Inherits TermFactory

			Friend Sub New()
				MyBase.New({"file-folder"}, 0, 0)
			End Sub

			Public Overrides Function Create(ByVal node As TreeNode) As Term
				Return New FileFolderTerm(node)
			End Function
		End Class

	End Class

	Friend NotInheritable Class FileNameTerm
		Inherits StringTerm

		Private Sub New(ByVal node As TreeNode)
			MyBase.New(node)
		End Sub

		''' <summary>
		''' Unlike the description, a null, empty or whitespace-only value is ignored here and the
		''' existing name stays, so this term cannot clear a file name.
		''' </summary>
		Public Overrides Sub AssignTo(ByVal ctx As Context, ByVal that As Term)
			Dim entityFile = DirectCast(ctx, EntityContext).GetFile(Me.Node)

			If entityFile Is Nothing Then Return

			Dim name = that.GetString(ctx)

			If Not String.IsNullOrWhiteSpace(name) Then
				entityFile.Name = name
			End If
		End Sub

		Public Overrides Function GetString(ByVal ctx As Context) As String
			Dim entityFile = DirectCast(ctx, EntityContext).GetFile(Me.Node)

			If entityFile Is Nothing Then Return Nothing

			Return entityFile.Name
		End Function

		Friend NotInheritable Class Factory
			Inherits TermFactory

			Friend Sub New()
				MyBase.New({"file-name"}, 0, 0)
			End Sub

			Public Overrides Function Create(ByVal node As TreeNode) As Term
				Return New FileNameTerm(node)
			End Function
		End Class

	End Class

	Friend NotInheritable Class FileFolderChanged
		Inherits BooleanTerm

		Private Sub New(ByVal node As TreeNode)
			MyBase.New(node)
		End Sub

		''' <summary>
		''' Returns the file's HasFolderChanged flag as is. The folder terms use the same flag to
		''' choose between the old and the new folder.
		''' </summary>
		Public Overrides Function GetBoolean(ByVal ctx As Context) As Boolean?
			Dim entityFile = DirectCast(ctx, EntityContext).GetFile(Me.Node)

			If entityFile Is Nothing Then Return Nothing

			Return entityFile.HasFolderChanged
		End Function

		Friend NotInheritable Class Factory
			Inherits TermFactory

			Friend Sub New()
				MyBase.New("file-folder-changed", 0, 0)
			End Sub

			Public Overrides Function Create(ByVal node As TreeNode) As Term
				Return New FileFolderChanged(node)
			End Function
		End Class

	End Class

	Friend NotInheritable Class FileFolderIDTerm
		Inherits IntegerTerm

		Private ReadOnly OldValue As Boolean

		Private Sub New(ByVal node As TreeNode)
			MyBase.New(node)

			Me.OldValue = node.UseOldValue()
		End Sub

		''' <summary>
		''' Uses the same rule as the folder term but yields the folder's numeric Id. For example,
		''' with OldValue set and a move from folder 7 to folder 9, the result is 7. Without a move
		''' it is the current folder's Id.
		''' </summary>
		Public Overrides Function GetInteger(ByVal ctx As Context) As Integer?
			Dim entityFile = DirectCast(ctx, EntityContext).GetFile(Me.Node)

			If entityFile Is Nothing Then Return Nothing

			If Me.OldValue AndAlso entityFile.HasFolderChanged Then
				Return entityFile.PreviousFolder?.Id
			End If

			Return entityFile.Folder?.Id
		End Function

		Friend NotInheritable Class Factory
			Inherits TermFactory

			Friend Sub New()
				MyBase.New("file-folder-id", 0, 0)
			End Sub

			Public Overrides Function Create(ByVal node As TreeNode) As Term
				Return New FileFolderIDTerm(node)
			End Function
		End Class

	End Class

End Namespace
