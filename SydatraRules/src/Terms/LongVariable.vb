' A typed long variable term kept either in a private field or in the Context under its ID. The
' constructor binds a getter and a setter delegate once, and all access goes through them. The
' constructor also seeds the starting value from the node's first operand, from its literal, or
' from the existing value. Undefine removes only a context-held entry.
Imports Sydatra.Rules.Internals

Namespace Terms

  Friend NotInheritable Class LongVariable : Inherits LongTerm : Implements IVariable

    Private ReadOnly ID As String
    Private ReadOnly IsContext As Boolean
    ''' <summary>
    ''' Bound in the constructor to the local or the context accessors below. ID must be set
    ''' beforehand, because the context pair keys on it.
    ''' </summary>
    Private ReadOnly GetVariable As Func(Of Context, Long?)
    Private ReadOnly SetVariable As Action(Of Context, Long?)
    Private LocalValue As Long?

    Friend Sub New(ctx As Context, node As TreeNode, variableId As String, inContext As Boolean)
      MyBase.New(node)
      Me.ID = variableId
      Me.IsContext = inContext
      If inContext Then
        Me.GetVariable = AddressOf Me.GetContextValue
        Me.SetVariable = AddressOf Me.SetContextValue
      Else
        Me.GetVariable = AddressOf Me.GetLocalValue
        Me.SetVariable = AddressOf Me.SetLocalValue
      End If
      ' InitValue uses the delegates, so it must come after they are bound.
      Me.InitValue(ctx)
    End Sub

    Public Overrides Sub AssignTo(ctx As Context, that As Term)
      ctx.ArgDepth.Invoke(Sub() Me.SetVariable(ctx, that.GetLong(ctx)))
    End Sub

    Public Overrides Function CompareTo(ctx As Context, that As Term, ignoreCase As Boolean) As Integer?
      Dim left = Me.GetLong(ctx)
      If left Is Nothing Then Return Nothing
      ' The right side is evaluated only when the left value exists, and a missing side yields
      ' Nothing. For example, 10 against 4 gives a positive number; ignoreCase has no role for
      ' longs.
      Dim right = ctx.ArgDepth.Invoke(Function() that.GetLong(ctx))
      If right Is Nothing Then Return Nothing
      Return left.Value.CompareTo(right.Value)
    End Function

    Public Overrides Function GetLong(ctx As Context) As Long?
      Return Me.GetVariable(ctx)
    End Function

    Friend Sub Undefine(ctx As Context) Implements IVariable.Undefine
      ' A local value is not cleared here.
      If Me.IsContext Then ctx.RemoveValue(Me.ID)
    End Sub

    Private Sub InitValue(ctx As Context)
      If Me.Node.SubTerms.Count > 0 Then
        Me.AssignTo(ctx, Me.Node.SubTerms(0))
      ElseIf Me.Node.HasValue() Then
        Me.SetVariable(ctx, Me.Node.GetLongValue())
      Else
        ' With no operand and no literal, the value is written back as it is. A context variable
        ' stores again the Context's entry under ID, and a local one stays Nothing.
        Me.SetVariable(ctx, Me.GetVariable(ctx))
      End If
    End Sub

    Private Function GetLocalValue(ctx As Context) As Long?
      Return Me.LocalValue
    End Function

    Private Sub SetLocalValue(ctx As Context, value As Long?)
      Me.LocalValue = value
    End Sub

    Private Function GetContextValue(ctx As Context) As Long?
      Return ctx.GetLong(Me.ID)
    End Function

    Private Sub SetContextValue(ctx As Context, value As Long?)
      ctx(Me.ID) = value
    End Sub

  End Class

End Namespace
