Imports Sydatra.Rules.Internals

Namespace Terms

  ''' <summary>
  ''' Implements a math term with one operand, registered by its factory under "to-rad" and
  ''' "to-radians". Its decimal value passes the operand's decimal through the inherited ToRadians
  ''' helper.
  ''' </summary>
  Friend NotInheritable Class ToRadians
    Inherits MathTerm

#Region " Construction "
    Private ReadOnly Target As Term
    Private Sub New(ByVal node As TermNode)
      MyBase.New(node)

      ' Only the first sub-term is read. A SubTerms that is not a List(Of Term) throws on the
      ' cast, and an empty list throws on the index.
      Target = DirectCast(node.SubTerms, List(Of Term))(0)
    End Sub
#End Region

#Region " Inherited "
    ' Evaluate as a Decimal
    Protected Overrides Function TryGetDecimal(ctx As Context) As Decimal
      Return Me.ToRadians(Target.GetDecimal(ctx))
    End Function

    Public Overrides Function HasValue(ctx As Context) As Boolean
      ' A value exists exactly when the operand has one.
      Return Target.HasValue(ctx)
    End Function
#End Region

#Region " Factory "
    Friend NotInheritable Class Factory
      Inherits TermFactory

      Friend Sub New()
        MyBase.New({"to-rad", "to-radians"}, 1, 1)
      End Sub

      Public Overrides Function Create(node As TermNode) As Term
        Return New ToRadians(node)
      End Function
    End Class
#End Region

  End Class

End Namespace
