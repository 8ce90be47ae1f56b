' Deletes a work file at the path that WorkFilePath.GetFilePath builds from the context, this node
' and a name. The name is the node's fixed name or, when the node has a sub-term, that sub-term
' evaluated at run time. A file that does not exist is not an error.
Imports Sydatra.Rules.Internals
Imports System.IO

Namespace Library
  Friend NotInheritable Class WorkFileDelete
    Inherits Sydatra.Rules.Internals.ActionBase

    Private ReadOnly Name As String
    Private ReadOnly NameTerm As Sydatra.Rules.Internals.Term

    Private Sub New(ByVal node As Sydatra.Rules.Internals.TreeNode)
      MyBase.New(node)

      If (node.SubTerms.Count > 0) Then
        ' Only one of NameTerm and Name is set, and GetFilePath receives both, the unset one being
        ' Nothing.
        Me.NameTerm = node.SubTerms(0)
      Else
        Me.Name = node.GetName()
      End If
    End Sub

    Protected Overrides Function Execute(ByVal ctx As Sydatra.Rules.Context) As Sydatra.Rules.Internals.Control
      Dim path As String = WorkFilePath.GetFilePath(ctx, MyBase.Node, Me.Name, Me.NameTerm)

      ' When no file exists at the path, the action does nothing and continues.
      If File.Exists(path) Then File.Delete(path)

      Return Sydatra.Rules.Internals.Control.Continue
    End Function


    Friend NotInheritable Class Factory
      Inherits Sydatra.Rules.Internals.ActionFactory

      Public Sub New()
        MyBase.New("work-file-delete", 0, 1, 0, 0)

        MyBase.RegisterStringTerm("name")
      End Sub

      Public Overrides Function Create(ByVal node As Sydatra.Rules.Internals.TreeNode) As Sydatra.Rules.Internals.Action
        Return New WorkFileDelete(node)
      End Function

    End Class

  End Class
End Namespace
