' Two actions, file-delete and file-write, act on a file whose path comes from
' Terms.WorkFilePath.GetFilePath. The path is built either from a fixed name read from the node
' when the rules compile, or from a name term evaluated on each run. Only one of Name and NameTerm
' is ever set, and both are handed to GetFilePath. Deleting a file that does not exist does
' nothing. Writing creates any missing folders, then replaces the whole file with the content as
' UTF-8 text.
Imports System.IO
Imports System.Text
Imports Sydatra.Rules
Imports Sydatra.Rules.Internals
Imports Sydatra.Core

Namespace Actions

    Friend NotInheritable Class WorkFileDelete
        Inherits ActionBase

        Private ReadOnly Name As String
        Private ReadOnly NameTerm As Term

        Private Sub New(ByVal node As TreeNode)
            MyBase.New(node)

            ' The first sub-term, if there is one, supplies the name at run time. Otherwise the
            ' node's own name is fixed now.
            If (node.SubTerms.Count > 0) Then
                Me.NameTerm = node.SubTerms(0)
            Else
                Me.Name = node.GetName
            End If
        End Sub

        Protected Overrides Function Execute(ByVal ctx As Context) As Internals.Control
            Dim sPath = Terms.WorkFilePath.GetFilePath(ctx, Me.Node, Me.Name, Me.NameTerm)
            ' The existence check makes deleting an absent file a quiet no-op.
            If (File.Exists(sPath)) Then
                File.Delete(sPath)
            End If

            Return Control.None
        End Function

        Friend NotInheritable Class Factory
            Inherits ActionFactory

            Public Sub New()
                MyBase.New("file-delete", 0, 1, 0, 0)

                Me.RegisterStringTerm("name")
            End Sub

            Public Overrides Function Create(ByVal node As TreeNode) As Action
                Return New WorkFileDelete(node)
            End Function

        End Class

    End Class

    Friend NotInheritable Class WorkFileWrite
        Inherits ActionBase

        Private ReadOnly Name As String
        Private ReadOnly NameTerm As Term
        Private ReadOnly ContentTerm As Term

        Private Sub New(ByVal node As TreeNode)
            MyBase.New(node)

            ' The name term is looked up with the flag False, and its absence falls back to the
            ' node's name. Content below is looked up with True.
            Me.NameTerm = node.GetTerm("name", False)
            If (Me.NameTerm Is Nothing) Then
                Me.Name = node.GetName
            End If

            Me.ContentTerm = node.GetTerm("content", True)
        End Sub

        Protected Overrides Function Execute(ByVal ctx As Context) As Internals.Control
            Dim sPath = Terms.WorkFilePath.GetFilePath(ctx, Me.Node, Me.Name, Me.NameTerm)
            Dim sDirectory = Path.GetDirectoryName(sPath)
            Dim sContent = Me.ContentTerm.GetString(ctx)
            ' A Nothing result becomes an empty string, so the file is still created or truncated
            ' to zero length.
            If (sContent Is Nothing) Then sContent = String.Empty

            ' CreateDirectory builds every missing level of the folder path and does nothing when
            ' the folder already exists, so the write that follows has a folder to go into.
            Directory.CreateDirectory(sDirectory)
            File.WriteAllText(sPath, sContent, TextEncoding.UTF8)

            Return Control.None
        End Function

        Friend NotInheritable Class Factory
            Inherits ActionFactory

            Public Sub New()
                MyBase.New("file-write", 1, 2, 0, 0)

                Me.RegisterStringTerm("name")
                Me.RegisterStringTerm("content")
            End Sub

            Public Overrides Function Create(ByVal node As TreeNode) As Action
                Return New WorkFileWrite(node)
            End Function

        End Class

    End Class

End Namespace
