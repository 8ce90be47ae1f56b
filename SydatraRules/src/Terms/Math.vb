' Numeric terms of the rule language that evaluate their sub-terms as nullable decimals and
' combine them: exponentiation, n-th and square roots, rounding, truncation and subtraction. Each
' class takes its TreeNode at construction and reads any options from it once. On every GetDecimal
' call it asks its child terms for decimals through the shared Context. A child that yields
' Nothing normally makes the whole result Nothing, while Power and Subtract can instead substitute
' a configured value or skip that child. Each nested Factory builds its term from a node under the
' name or names it registers.
Imports Sydatra.Rules.Internals

Namespace Terms

    Friend NotInheritable Class Power
        Inherits DecimalTerm

        ''' <summary>
        ''' Replacement for a child that evaluates to Nothing; set only when the node declares a
        ''' null value and does not ask to skip nulls.
        ''' </summary>
        Private ReadOnly NullValue As Decimal?
        ''' <summary>
        ''' When True, children that evaluate to Nothing are left out of the chain; GetDecimal
        ''' checks it only after NullValue, and the constructor sets at most one of the two.
        ''' </summary>
        Private ReadOnly SkipNulls As Boolean

        Friend Sub New(ByVal node As TreeNode)
            MyBase.New(node)
            ' With no null setting on the node both fields keep their defaults, so any child that
            ' yields Nothing makes GetDecimal return Nothing.
            If node.HasNullValue() Then
                If node.SkipNulls() Then
                    SkipNulls = True
                Else
                    NullValue = node.GetNullValue()
                End If
            End If
        End Sub

        ''' <summary>
        ''' Folds the children left to right in Double, raising the running value to each next
        ''' operand, so pow(2, 3, 2) is (2^3)^2 = 64 rather than 2^9. A single child comes back
        ''' unchanged apart from the trip through Double; if every child was skipped the result is
        ''' Nothing.
        ''' </summary>
        Public Overrides Function GetDecimal(ByVal ctx As Context) As Decimal?
            Try
                ' Stays Nothing until the first usable operand, which becomes the base instead of
                ' being applied as an exponent.
                Dim d As Double? = Nothing
                For Each e In Node.SubTerms
                    Dim v = e.GetDecimal(ctx)
                    If v Is Nothing Then
                        If NullValue IsNot Nothing Then
                            v = NullValue
                        ElseIf SkipNulls Then
                            Continue For
                        Else
                            Return Nothing
                        End If
                    End If
                    If d IsNot Nothing Then
                        d = d ^ Convert.ToDouble(v.Value)
                    Else
                        d = Convert.ToDouble(v.Value)
                    End If
                Next
                If d Is Nothing Then Return Nothing
                ' The Decimal constructor throws OverflowException for NaN, infinity or values
                ' beyond the Decimal range, and the handler below turns that into a RuleException
                ' for this node.
                Return New Decimal(d.Value)
            Catch ex2 As RuleException
                Throw
            Catch ex2 As Exception
                Throw New RuleException(Node, ex2, ex2.Message)
            End Try
        End Function

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New(New String() {"pow", "power"}, 1, Integer.MaxValue)
            End Sub

            Public Overrides Function Create(ByVal node As TreeNode) As Term
                Return New Power(node)
            End Function
        End Class
    End Class

    Friend NotInheritable Class Round
        Inherits DecimalTerm

        Private ReadOnly Decimals As Integer

        Private Sub New(ByVal node As TreeNode)
            MyBase.New(node)
            ' Defaults to 0 places when the node gives no "decimals" value; Math.Round throws
            ' ArgumentOutOfRangeException for counts outside 0 to 28.
            Decimals = node.GetInteger("decimals", 0)
        End Sub

        Public Overrides Function GetDecimal(ByVal ctx As Context) As Decimal?
            Dim d = Node.SubTerms(0).GetDecimal(ctx)
            If d Is Nothing Then Return Nothing
            ' Midpoints round away from zero rather than to even: 2.5 becomes 3, -2.5 becomes -3,
            ' and 1.25 with one decimal becomes 1.3.
            Return Math.Round(d.Value, Decimals, MidpointRounding.AwayFromZero)
        End Function

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("round", 1, 1)
            End Sub

            Public Overrides Function Create(ByVal node As TreeNode) As Term
                Return New Round(node)
            End Function
        End Class
    End Class

    Friend NotInheritable Class NthRoot
        Inherits DecimalTerm

        Private Sub New(ByVal node As TreeNode)
            MyBase.New(node)
        End Sub

        ''' <summary>
        ''' Computes root(r, v) as v raised to 1/r, with the degree first: root(3, 27) gives
        ''' 27^(1/3), about 3. The reciprocal is taken in Decimal before the Double conversion, so a
        ''' degree of 0 raises DivideByZeroException, which is reported as a RuleException for this
        ''' node.
        ''' </summary>
        Public Overrides Function GetDecimal(ByVal ctx As Context) As Decimal?
            Try
                Dim r = Node.SubTerms(0).GetDecimal(ctx)
                If r Is Nothing Then Return Nothing
                Dim v = Node.SubTerms(1).GetDecimal(ctx)
                If v Is Nothing Then Return Nothing
                Return New Decimal(Math.Pow(Convert.ToDouble(v.Value), Convert.ToDouble(1D / r.Value)))
            Catch ex2 As RuleException
                Throw
            Catch ex2 As Exception
                Throw New RuleException(Node, ex2, ex2.Message)
            End Try
        End Function

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("root", 2, 2)
            End Sub

            Public Overrides Function Create(ByVal node As TreeNode) As Term
                Return New NthRoot(node)
            End Function
        End Class
    End Class

    Friend NotInheritable Class SquareRoot
        Inherits DecimalTerm

        Private Sub New(ByVal node As TreeNode)
            MyBase.New(node)
        End Sub

        Public Overrides Function GetDecimal(ByVal ctx As Context) As Decimal?
            Dim d = Node.SubTerms(0).GetDecimal(ctx)
            If d Is Nothing Then Return Nothing
            ' The value passes through Double, so digits beyond Double precision are lost before
            ' conversion back to Decimal.
            Return New Decimal(Math.Sqrt(Convert.ToDouble(d.Value)))
        End Function

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("sqrt", 1, 1)
            End Sub

            Public Overrides Function Create(ByVal node As TreeNode) As Term
                Return New SquareRoot(node)
            End Function
        End Class
    End Class

    Friend NotInheritable Class Subtract
        Inherits DecimalTerm

        Private ReadOnly NullValue As Decimal?
        Private ReadOnly SkipNulls As Boolean

        Friend Sub New(ByVal node As TreeNode)
            MyBase.New(node)
            If node.HasNullValue() Then
                If node.SkipNulls() Then
                    SkipNulls = True
                Else
                    NullValue = node.GetNullValue()
                End If
            End If
        End Sub

        ''' <summary>
        ''' Takes the first usable child as the starting value and subtracts every later one:
        ''' sub(10, 3, 2) gives 5. With skipping, sub(10, Nothing, 2) gives 8, as it does with a
        ''' null value of 0. When every child is skipped the result is Nothing.
        ''' </summary>
        Public Overrides Function GetDecimal(ByVal ctx As Context) As Decimal?
            Try
                Dim v As Decimal? = Nothing
                For Each e In Node.SubTerms
                    Dim d = e.GetDecimal(ctx)
                    If d Is Nothing Then
                        If NullValue IsNot Nothing Then
                            d = NullValue
                        ElseIf SkipNulls Then
                            Continue For
                        Else
                            Return Nothing
                        End If
                    End If
                    If v IsNot Nothing Then
                        ' Decimal subtraction throws OverflowException beyond the Decimal range,
                        ' which the handler below wraps in a RuleException.
                        v -= d
                    Else
                        v = d
                    End If
                Next
                Return v
            Catch ex2 As RuleException
                Throw
            Catch ex2 As Exception
                Throw New RuleException(Node, ex2, ex2.Message)
            End Try
        End Function

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New(New String() {"sub", "subtract", "diff"}, 1, Integer.MaxValue)
            End Sub

            Public Overrides Function Create(ByVal node As TreeNode) As Term
                Return New Subtract(node)
            End Function
        End Class
    End Class

    Friend NotInheritable Class Truncate
        Inherits DecimalTerm

        Private Sub New(ByVal node As TreeNode)
            MyBase.New(node)
        End Sub

        Public Overrides Function GetDecimal(ByVal ctx As Context) As Decimal?
            Dim d = Node.SubTerms(0).GetDecimal(ctx)
            If d Is Nothing Then Return Nothing
            ' Drops the fractional part toward zero, so 2.7 becomes 2 and -2.7 becomes -2.
            Return Math.Truncate(d.Value)
        End Function

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New(New String() {"trunc", "truncate"}, 1, 1)
            End Sub

            Public Overrides Function Create(ByVal node As TreeNode) As Term
                Return New Truncate(node)
            End Function
        End Class
    End Class
End Namespace
