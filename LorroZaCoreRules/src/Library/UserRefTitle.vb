' String term that reads a user-reference extension column and returns the Title of the referenced
' user. The column is loaded from a fixed id or an id sub-term. Its current or old value is read
' through the ExtensionDAL, converted with CInt and passed to User.Load.
Imports LorroZa.Core.Extensions
Imports LorroZa.Core.Payments
Imports LorroZa.Core.Rules.Internals
Imports LorroZa.Core.Security
Imports Sydatra.Rules
Imports Sydatra.Rules.Internals
Imports System
Imports TreeNode = Sydatra.Rules.Internals.TreeNode

Namespace Library
Friend NotInheritable Class UserRefTitle
  Inherits StringTerm

  Private ReadOnly ID As String
  Private ReadOnly IDTerm As Term
  Private ReadOnly OldValue As Boolean

  Private Sub New(node As TreeNode)
    MyBase.New(node)
    IDTerm = node.GetTerm("id", False)
    If IDTerm Is Nothing Then
      ' The fixed id is taken only when no id sub-term exists.
      ID = node.GetID(Of UserColumn)()
    End If
    OldValue = node.UseOldValue()
  End Sub

  Protected Overrides Function GetStringValue(ctx As Context) As String
    Dim ectx As EntityContext = CType(ctx, EntityContext)
    Dim col As UserColumn = ectx.LoadUserColumn(Node, ID, IDTerm)
    Dim dal As ExtensionDAL = ectx.GetDAL(Node, col)
    ' Each missing step yields Nothing: no DAL for the column, no stored value, or no user for
    ' that id.
    If dal Is Nothing Then Return Nothing

    Dim value As Object = dal.GetObject(col, OldValue)
    If value Is Nothing Then Return Nothing

    ' The stored value must convert to Integer with CInt, since it is used as the user's key.
    Dim u As User = User.Load(CInt(value))
    If u Is Nothing Then Return Nothing
    Return u.Title
  End Function

  Friend NotInheritable Class Factory
    Inherits TermFactory

    Friend Sub New()
      MyBase.New("ext-user-title", 0, 2)
      RegisterStringTerm("id")
      RegisterStringTerm("depth")
      OnlyLocalTerms = True
    End Sub

    Public Overrides Function Create(node As TreeNode) As Term
      Return New UserRefTitle(node)
    End Function
  End Class
End Class
End Namespace
