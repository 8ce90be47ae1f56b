' An abstract term that stands in for another term, chosen at run time: every value read,
' comparison and assignment goes to whatever GetTarget returns for the given context. Each member
' wraps its call in a lambda and passes it to Invoke, which resolves the target and applies the
' lambda, so Invoke is the one place where target lookup happens. Node and Keyword are not
' forwarded; they come from the node given to the constructor.
Imports System.Diagnostics.CodeAnalysis

Namespace Internals

  Public MustInherit Class TermProxy : Implements Term

    Private _Node As TreeNode

    ''' <summary>
    ''' Called again on every forwarded operation, so two reads in one evaluation may reach
    ''' different targets if the context changes between them.
    ''' </summary>
    Protected MustOverride Function GetTarget(ctx As Context) As Term

    Public ReadOnly Property Node As TreeNode Implements Term.Node
      Get
        Return _Node
      End Get
    End Property

    Public ReadOnly Property Keyword As String Implements Term.Keyword
      Get
        ' Taken from this proxy's own node, never from the target.
        Return Node.Keyword
      End Get
    End Property

    Protected Sub New(node As TreeNode)
      _Node = node
    End Sub

    Public Overridable Sub AssignTo(ctx As Context, that As Term) Implements Term.AssignTo
      ' AssignTo returns nothing, so the lambda returns a dummy True only to fit Invoke's Func(Of
      ' Term, T) signature.
      Invoke(ctx, Function(target)
                    target.AssignTo(ctx, that)
                    Return True
                  End Function)
    End Sub

    Public Function CompareTo(ctx As Context, that As Term, ignoreCase As Boolean) As Integer? Implements Term.CompareTo
      Return Invoke(ctx, Function(target) target.CompareTo(ctx, that, ignoreCase))
    End Function

    Public Function GetDataType(ctx As Context) As DataType Implements Term.GetDataType
      Return Invoke(ctx, Function(target) target.GetDataType(ctx))
    End Function

    Public Function GetBoolean(ctx As Context) As Boolean? Implements Term.GetBoolean
      Return Invoke(ctx, Function(target) target.GetBoolean(ctx))
    End Function

    Public Function GetDate(ctx As Context) As DateTime? Implements Term.GetDate
      Return Invoke(ctx, Function(target) target.GetDate(ctx))
    End Function

    Public Function GetDecimal(ctx As Context) As Decimal? Implements Term.GetDecimal
      Return Invoke(ctx, Function(target) target.GetDecimal(ctx))
    End Function

    Public Function GetInteger(ctx As Context) As Integer? Implements Term.GetInteger
      Return Invoke(ctx, Function(target) target.GetInteger(ctx))
    End Function

    Public Function GetLong(ctx As Context) As Long? Implements Term.GetLong
      Return Invoke(ctx, Function(target) target.GetLong(ctx))
    End Function


    <SuppressMessage("Microsoft.Design", "CA1024:UsePropertiesWhereAppropriate")>
    Public Function GetString(ctx As Context) As String Implements Term.GetString
      Return Invoke(ctx, Function(target) target.GetString(ctx))
    End Function


    <SuppressMessage("Microsoft.Design", "CA1024:UsePropertiesWhereAppropriate")>
    Public Function GetValue(ctx As Context) As Object Implements Term.GetValue
      Return Invoke(ctx, Function(target) target.GetValue(ctx))
    End Function

    Public Overridable Function HasValue(ctx As Context) As Boolean Implements Term.HasValue
      Return Invoke(ctx, Function(target) target.HasValue(ctx))
    End Function

    ''' <summary>
    ''' Overriding this changes the behaviour of every forwarded member at once, including
    ''' CompareTo, the typed getters and the Overridable AssignTo and HasValue unless those are also
    ''' overridden.
    ''' </summary>
    Protected Overridable Function Invoke(Of T)(ctx As Context, op As Func(Of Term, T)) As T
      Return op.Invoke(GetTarget(ctx))
    End Function

  End Class

End Namespace
