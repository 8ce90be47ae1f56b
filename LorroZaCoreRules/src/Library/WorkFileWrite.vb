' Writes text to a work file as UTF-8, creating its folder first. The file name comes from a
' "name" term evaluated at run time or, without one, from the node's fixed name. The path is built
' by WorkFilePath.GetFilePath, the same way as in WorkFileDelete. An existing file at that path is
' overwritten.
Imports Sydatra.Rules.Internals
Imports System.IO

Namespace Library
  Friend NotInheritable Class WorkFileWrite
    Inherits Sydatra.Rules.Internals.ActionBase

    Private ReadOnly Name As String
    Private ReadOnly NameTerm As Sydatra.Rules.Internals.Term
    Private ReadOnly ContentTerm As Sydatra.Rules.Internals.Term

    Private Sub New(ByVal node As Sydatra.Rules.Internals.TreeNode)
      MyBase.New(node)

      Me.NameTerm = node.GetTerm("name", False)

      If (Me.NameTerm Is Nothing) Then Me.Name = node.GetName()
      ' The content term is fetched with GetTerm's flag set to True, unlike the optional terms
      ' fetched with False, and it is used in Execute without a Nothing check.
      Me.ContentTerm = node.GetTerm("content", True)
    End Sub

    Protected Overrides Function Execute(ByVal ctx As Sydatra.Rules.Context) As Sydatra.Rules.Internals.Control
      Dim filePath As String = WorkFilePath.GetFilePath(ctx, MyBase.Node, Me.Name, Me.NameTerm)
      Dim dir As String = Path.GetDirectoryName(filePath)
      ' Content of Nothing writes an empty file rather than failing.
      Dim content As String = If(Me.ContentTerm.GetString(ctx), String.Empty)

      ' WriteAllText does not create missing folders, so the folder is created first;
      ' CreateDirectory does nothing when it already exists.
      Directory.CreateDirectory(dir)

      File.WriteAllText(filePath, content, Sydatra.Core.TextEncoding.UTF8)

      Return Sydatra.Rules.Internals.Control.Continue
    End Function


    Friend NotInheritable Class Factory
      Inherits Sydatra.Rules.Internals.ActionFactory

      Public Sub New()
        MyBase.New("work-file-write", 1, 2, 0, 0)

        MyBase.RegisterStringTerm("name")
        MyBase.RegisterStringTerm("content")
      End Sub

      Public Overrides Function Create(ByVal node As Sydatra.Rules.Internals.TreeNode) As Sydatra.Rules.Internals.Action
        Return New WorkFileWrite(node)
      End Function

    End Class

  End Class
End Namespace
