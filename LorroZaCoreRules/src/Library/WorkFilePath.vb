' String term that builds a path in the shared work folder from a file name. The name is the first
' sub-term if present, otherwise the node's name attribute. GetFilePath does the work and is
' Friend Shared, so it can be called without an instance. Failures other than RuleException are
' wrapped in one tied to this node and keyword.
Imports Sydatra.Rules
Imports Sydatra.Rules.Internals
Imports LorroZa.Core.Rules.My.Resources
Imports LorroZa.Core.Settings
Imports System.IO

Namespace Library
	Friend NotInheritable Class WorkFilePath
		Inherits StringTerm

#Region " Object Model "

		Private ReadOnly Name As String
		Private ReadOnly NameTerm As Term

		Private Sub New(node As TreeNode)
			MyBase.New(node)

			If node.SubTerms.Count > 0 Then
				NameTerm = node.SubTerms(0)
			Else
				Name = node.GetName()
			End If
		End Sub

#End Region

		Protected Overrides Function GetStringValue(ctx As Context) As String
			Try
				Return GetFilePath(ctx, Node, Name, NameTerm)

			Catch ex As RuleException
				' Rule errors are rethrown unchanged, so they are not wrapped a second time.
				Throw

			Catch ex As Exception
				Throw New RuleException(Node, ex, My.Resources.ERR_FAILED_TO_EVAL_TERM, Keyword)
			End Try
		End Function

		''' <summary>
		''' Only the file-name part of the given name is kept, so "sub\a.txt" becomes the shared
		''' folder joined with "a.txt".
		''' </summary>
		Friend Shared Function GetFilePath(ctx As Context, node As TreeNode, name As String, nameTerm As Term) As String
			'Get file name from term?
			If nameTerm IsNot Nothing Then
				name = nameTerm.GetString(ctx)

				If String.IsNullOrWhiteSpace(name) Then
					Throw New RuleException(node, "File name sub-term must have a value.")
				End If
			End If

			'Check for application work directory
			Dim sharedDir = SystemSetting.GetSharedFolder()
			' A blank or unset shared folder is a rule error raised before any path is built.
			If String.IsNullOrWhiteSpace(sharedDir) Then
				Throw New RuleException(node, "Application Work Directory is not set.")
			End If

			'Return file path
			Return Path.Combine(sharedDir, Path.GetFileName(name))
		End Function

#Region " Factory "

		Friend NotInheritable Class Factory
			Inherits TermFactory

			Public Sub New()
				MyBase.New("work-file-path", 0, 1)

				RegisterStringTerm("name")
			End Sub

			Public Overrides Function Create(node As TreeNode) As Term
				Return New WorkFilePath(node)
			End Function
		End Class

#End Region

	End Class
End Namespace
