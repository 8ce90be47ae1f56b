' Decimal-valued math functions over child terms. Each one evaluates its operands as Decimal,
' widens them to Double for a System.Math call and converts the result back with CDec, so
' precision is limited to that of Double. MathTerm.GetDecimal runs the subclass's TryGetDecimal
' and turns any non-rule exception, such as the OverflowException CDec raises for NaN or infinite
' results, into a RuleExecuteException tied to the node. Each class carries a nested factory that
' binds its keywords and builds it from a TermNode.
Imports Sydatra.Rules.Internals

Namespace Terms

    Friend MustInherit Class MathTerm
        Inherits DecimalTerm

#Region " Constants "

        ''' <summary>
        ''' Both constants are written to the full precision Decimal can hold, about 28 to 29
        ''' significant digits.
        ''' </summary>
        Friend Const E As Decimal = 2.7182818284590452353602874714D
        Friend Const PI As Decimal = 3.1415926535897932384626433833D

#End Region

#Region " Constructor "

        ''' <summary>
        ''' Takes a TermNode, so subclass constructors can read its SubTerms.
        ''' </summary>
        Protected Sub New(node As TermNode)
            MyBase.New(node)
        End Sub

#End Region

#Region " Overridden Methods "

        Public Overrides Function GetDecimal(ctx As Context) As Decimal
            Try
                ' Rule exceptions pass through untouched so that nested terms keep their own node
                ' in the error; anything else is wrapped with this node.
                Return TryGetDecimal(ctx)
            Catch ex As RuleException
                Throw
            Catch ex As Exception
                Throw New RuleExecuteException(Node, ex, ex.Message)
            End Try
        End Function

        Protected Function ToDegrees(radians As Decimal) As Decimal
            ' The ratio is computed in Decimal first, so an input of PI gives 180 up to rounding
            ' in the last digits.
            Return radians * (180D / PI)
        End Function

        Protected Function ToRadians(degrees As Decimal) As Decimal
            ' Example: 90 degrees times PI/180 gives about 1.5708 radians.
            Return degrees * (PI / 180D)
        End Function

        ''' <summary>
        ''' Subclasses compute the raw result here, and callers go through GetDecimal to get the
        ''' exception wrapping.
        ''' </summary>
        Protected MustOverride Function TryGetDecimal(ctx As Context) As Decimal

#End Region

    End Class

    ''' <summary>
    ''' Derives from DecimalTerm directly, so no exception wrapping applies. It takes no operands
    ''' and always returns MathTerm.E.
    ''' </summary>
    Friend NotInheritable Class Euler
        Inherits DecimalTerm

        Private Sub New(node As TermNode)
            MyBase.New(node)
        End Sub

        Public Overrides Function [GetDecimal](ctx As Context) As Decimal
            Return MathTerm.E
        End Function

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New({"e"}, 0, 0)
            End Sub

            Public Overrides Function Create(node As TermNode) As Internals.Term
                Return New Euler(node)
            End Function

        End Class

    End Class

    Friend NotInheritable Class Exp
        Inherits MathTerm

        ''' <summary>
        ''' The single operand, fixed when the term is built and evaluated afresh on each call.
        ''' </summary>
        Private ReadOnly Target As Internals.Term

        Private Sub New(node As TermNode)
            MyBase.New(node)
            ' Reads SubTerms(0), so the node must carry at least one sub-term; any beyond the
            ' first are ignored.
            Target = node.SubTerms(0)
        End Sub

        Protected Overrides Function TryGetDecimal(ctx As Context) As Decimal
            Dim val As Decimal = Target.GetDecimal(ctx)
            ' Results above Decimal's range, which inputs above about 66.5 produce, make CDec
            ' throw, and the error surfaces as a RuleExecuteException.
            Return CDec(Math.Exp(val))
        End Function

        Public Overrides Function HasValue(ctx As Context) As Boolean
            ' Has a value exactly when the operand does; TryGetDecimal does not check this itself.
            Return Target.HasValue(ctx)
        End Function

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New({"exp"}, 1, 1)
            End Sub

            Public Overrides Function Create(node As TermNode) As Internals.Term
                Return New Exp(node)
            End Function

        End Class

    End Class

    Friend NotInheritable Class Sine
        Inherits MathTerm

        Private ReadOnly Target As Internals.Term

        Private Sub New(node As TermNode)
            MyBase.New(node)
            Target = node.SubTerms(0)
        End Sub

        Protected Overrides Function TryGetDecimal(ctx As Context) As Decimal
            Dim val As Decimal = Target.GetDecimal(ctx)
            ' The operand is in radians, so 90 means 90 radians, not a right angle.
            Return CDec(Math.Sin(val))
        End Function

        Public Overrides Function HasValue(ctx As Context) As Boolean
            Return Target.HasValue(ctx)
        End Function

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New({"sin", "sine"}, 1, 1)
            End Sub

            Public Overrides Function Create(node As TermNode) As Internals.Term
                Return New Sine(node)
            End Function

        End Class

    End Class

    Friend NotInheritable Class Cosine
        Inherits MathTerm

        Private ReadOnly Target As Internals.Term

        Private Sub New(node As TermNode)
            MyBase.New(node)
            Target = node.SubTerms(0)
        End Sub

        Protected Overrides Function TryGetDecimal(ctx As Context) As Decimal
            Dim val As Decimal = Target.GetDecimal(ctx)
            ' Input is in radians, and the result lies in [-1, 1], so CDec cannot overflow here.
            Return CDec(Math.Cos(val))
        End Function

        Public Overrides Function HasValue(ctx As Context) As Boolean
            Return Target.HasValue(ctx)
        End Function

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New({"cos", "cosine"}, 1, 1)
            End Sub

            Public Overrides Function Create(node As TermNode) As Internals.Term
                Return New Cosine(node)
            End Function

        End Class

    End Class

    Friend NotInheritable Class Tangent
        Inherits MathTerm

        Private ReadOnly Target As Internals.Term

        Private Sub New(node As TermNode)
            MyBase.New(node)
            Target = node.SubTerms(0)
        End Sub

        Protected Overrides Function TryGetDecimal(ctx As Context) As Decimal
            Dim val As Decimal = Target.GetDecimal(ctx)
            ' Input is in radians; results grow without bound near odd multiples of pi/2.
            Return CDec(Math.Tan(val))
        End Function

        Public Overrides Function HasValue(ctx As Context) As Boolean
            Return Target.HasValue(ctx)
        End Function

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New({"tan", "tangent"}, 1, 1)
            End Sub

            Public Overrides Function Create(node As TermNode) As Internals.Term
                Return New Tangent(node)
            End Function

        End Class

    End Class

    Friend NotInheritable Class ToDegrees
        Inherits MathTerm

        Private ReadOnly Target As Internals.Term

        Private Sub New(node As TermNode)
            MyBase.New(node)
            Target = node.SubTerms(0)
        End Sub

        Protected Overrides Function TryGetDecimal(ctx As Context) As Decimal
            Dim val As Decimal = Target.GetDecimal(ctx)
            ' Me. makes this resolve to the inherited MathTerm method rather than to this class,
            ' which shares the name. Example: an input of PI gives about 180.
            Return Me.ToDegrees(val)
        End Function

        Public Overrides Function HasValue(ctx As Context) As Boolean
            Return Target.HasValue(ctx)
        End Function

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New({"to-deg", "to-degrees"}, 1, 1)
            End Sub

            Public Overrides Function Create(node As TermNode) As Internals.Term
                Return New ToDegrees(node)
            End Function

        End Class

    End Class

    Friend NotInheritable Class ArcTangent2
        Inherits MathTerm

        Private ReadOnly XTerm As Internals.Term
        Private ReadOnly YTerm As Internals.Term

        Private Sub New(node As TermNode)
            MyBase.New(node)
            XTerm = node.SubTerms(0)
            YTerm = node.SubTerms(1)
        End Sub

        Protected Overrides Function TryGetDecimal(ctx As Context) As Decimal
            Dim x As Decimal = XTerm.GetDecimal(ctx)
            Dim y As Decimal = YTerm.GetDecimal(ctx)
            ' The first sub-term is x and the second is y, but Math.Atan2 takes y first. With x =
            ' 0 and y = 1 the result is pi/2, about 1.5708, and x = y = 0 gives 0.
            Return CDec(Math.Atan2(y, x))
        End Function

        Public Overrides Function HasValue(ctx As Context) As Boolean
            ' Defers to the context's check over both operands.
            Return ctx.HasValue(XTerm, YTerm)
        End Function

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                ' Three spellings map to this term, and the constructor reads two sub-terms, so
                ' the node needs at least two.
                MyBase.New({"atan2", "arctan2", "arctangent2"}, 2, 2)
            End Sub

            Public Overrides Function Create(node As TermNode) As Internals.Term
                Return New ArcTangent2(node)
            End Function

        End Class

    End Class

    Friend NotInheritable Class ArcTangent
        Inherits MathTerm

        Private ReadOnly Target As Internals.Term

        Private Sub New(node As TermNode)
            MyBase.New(node)
            Target = node.SubTerms(0)
        End Sub

        Protected Overrides Function TryGetDecimal(ctx As Context) As Decimal
            Dim val As Decimal = Target.GetDecimal(ctx)
            ' Any Decimal input is valid, and the result lies in (-pi/2, pi/2).
            Return CDec(Math.Atan(val))
        End Function

        Public Overrides Function HasValue(ctx As Context) As Boolean
            Return Target.HasValue(ctx)
        End Function

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New({"atan", "arctan", "arctangent"}, 1, 1)
            End Sub

            Public Overrides Function Create(node As TermNode) As Internals.Term
                Return New ArcTangent(node)
            End Function

        End Class

    End Class

    Friend NotInheritable Class ArcSine
        Inherits MathTerm

        Private ReadOnly Target As Internals.Term

        Private Sub New(node As TermNode)
            MyBase.New(node)
            Target = node.SubTerms(0)
        End Sub

        Protected Overrides Function TryGetDecimal(ctx As Context) As Decimal
            Dim val As Decimal = Target.GetDecimal(ctx)
            ' Inputs outside [-1, 1] give NaN, which CDec rejects with an OverflowException that
            ' GetDecimal wraps.
            Return CDec(Math.Asin(val))
        End Function

        Public Overrides Function HasValue(ctx As Context) As Boolean
            Return Target.HasValue(ctx)
        End Function

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New({"asin", "arcsin", "arcsine"}, 1, 1)
            End Sub

            Public Overrides Function Create(node As TermNode) As Internals.Term
                Return New ArcSine(node)
            End Function

        End Class

    End Class

    Friend NotInheritable Class ArcCosine
        Inherits MathTerm

        Private ReadOnly Target As Internals.Term

        Private Sub New(node As TermNode)
            MyBase.New(node)
            Target = node.SubTerms(0)
        End Sub

        Protected Overrides Function TryGetDecimal(ctx As Context) As Decimal
            Dim val As Decimal = Target.GetDecimal(ctx)
            ' Same domain as ArcSine: outside [-1, 1] the call fails. The result lies in [0, pi].
            Return CDec(Math.Acos(val))
        End Function

        Public Overrides Function HasValue(ctx As Context) As Boolean
            Return Target.HasValue(ctx)
        End Function

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New({"acos", "arccos", "arccosine"}, 1, 1)
            End Sub

            Public Overrides Function Create(node As TermNode) As Internals.Term
                Return New ArcCosine(node)
            End Function

        End Class

    End Class

    Friend NotInheritable Class LogBase10
        Inherits MathTerm

        Private ReadOnly Target As Internals.Term

        Private Sub New(node As TermNode)
            MyBase.New(node)
            Target = node.SubTerms(0)
        End Sub

        Protected Overrides Function TryGetDecimal(ctx As Context) As Decimal
            Dim val As Decimal = Target.GetDecimal(ctx)
            ' Zero gives negative infinity and negative numbers give NaN; both make CDec throw and
            ' are reported as execution errors. Example: 1000 gives 3.
            Return CDec(Math.Log10(val))
        End Function

        Public Overrides Function HasValue(ctx As Context) As Boolean
            Return Target.HasValue(ctx)
        End Function

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New({"log10"}, 1, 1)
            End Sub

            Public Overrides Function Create(node As TermNode) As Internals.Term
                Return New LogBase10(node)
            End Function

        End Class

    End Class

    Friend NotInheritable Class Logarithm
        Inherits MathTerm

        Private ReadOnly Target As Internals.Term

        Private Sub New(node As TermNode)
            MyBase.New(node)
            Target = node.SubTerms(0)
        End Sub

        Protected Overrides Function TryGetDecimal(ctx As Context) As Decimal
            Dim val As Decimal = Target.GetDecimal(ctx)
            ' Natural logarithm, so E gives about 1. Zero and negative numbers fail as in
            ' LogBase10.
            Return CDec(Math.Log(val))
        End Function

        Public Overrides Function HasValue(ctx As Context) As Boolean
            Return Target.HasValue(ctx)
        End Function

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New({"ln"}, 1, 1)
            End Sub

            Public Overrides Function Create(node As TermNode) As Internals.Term
                Return New Logarithm(node)
            End Function

        End Class

    End Class

    Friend NotInheritable Class LogBaseN
        Inherits MathTerm

        Private ReadOnly Left As Internals.Term
        Private ReadOnly Right As Internals.Term

        Private Sub New(node As TermNode)
            MyBase.New(node)
            Left = node.SubTerms(0)
            Right = node.SubTerms(1)
        End Sub

        Protected Overrides Function TryGetDecimal(ctx As Context) As Decimal
            Dim leftValue As Decimal = Me.Left.GetDecimal(ctx)
            Dim rightValue As Decimal = Me.Right.GetDecimal(ctx)
            ' The first sub-term is the base and the second is the number: children 2 and 8
            ' compute Math.Log(8, 2) = 3. A base of 1, or a number of zero or less, gives NaN or
            ' infinity and throws.
            Return CDec(Math.Log(rightValue, leftValue))
        End Function

        Public Overrides Function HasValue(ctx As Context) As Boolean
            ' Operands go to the context in number-then-base order, the reverse of how they are
            ' read above.
            Return ctx.HasValue(Right, Left)
        End Function

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                ' The constructor reads two sub-terms, so the node needs at least two.
                MyBase.New({"logn"}, 2, 2)
            End Sub

            Public Overrides Function Create(node As TermNode) As Internals.Term
                Return New LogBaseN(node)
            End Function

        End Class

    End Class

    Friend NotInheritable Class HyperbolicCosine
        Inherits MathTerm

        Private ReadOnly Target As Internals.Term

        Private Sub New(node As TermNode)
            MyBase.New(node)
            Target = node.SubTerms(0)
        End Sub

        Protected Overrides Function TryGetDecimal(ctx As Context) As Decimal
            Dim val As Decimal = Target.GetDecimal(ctx)
            ' Grows like e^|x|/2, so inputs beyond about 67 in magnitude overflow Decimal and fail
            ' in CDec.
            Return CDec(Math.Cosh(val))
        End Function

        Public Overrides Function HasValue(ctx As Context) As Boolean
            Return Target.HasValue(ctx)
        End Function

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New({"cosh", "hyperbolic-cosine"}, 1, 1)
            End Sub

            Public Overrides Function Create(node As TermNode) As Internals.Term
                Return New HyperbolicCosine(node)
            End Function

        End Class

    End Class

    Friend NotInheritable Class HyperbolicSine
        Inherits MathTerm

        Private ReadOnly Target As Internals.Term

        Private Sub New(node As TermNode)
            MyBase.New(node)
            Target = node.SubTerms(0)
        End Sub

        Protected Overrides Function TryGetDecimal(ctx As Context) As Decimal
            Dim val As Decimal = Target.GetDecimal(ctx)
            ' As with cosh, magnitudes beyond about 67 overflow. Negative inputs give negative
            ' results.
            Return CDec(Math.Sinh(val))
        End Function

        Public Overrides Function HasValue(ctx As Context) As Boolean
            Return Target.HasValue(ctx)
        End Function

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New({"sinh", "hyperbolic-sine"}, 1, 1)
            End Sub

            Public Overrides Function Create(node As TermNode) As Internals.Term
                Return New HyperbolicSine(node)
            End Function

        End Class

    End Class

    Friend NotInheritable Class HyperbolicTangent
        Inherits MathTerm

        Private ReadOnly Target As Internals.Term

        Private Sub New(node As TermNode)
            MyBase.New(node)
            Target = node.SubTerms(0)
        End Sub

        Protected Overrides Function TryGetDecimal(ctx As Context) As Decimal
            Dim val As Decimal = Target.GetDecimal(ctx)
            ' The result stays within [-1, 1], so this cannot overflow.
            Return CDec(Math.Tanh(val))
        End Function

        Public Overrides Function HasValue(ctx As Context) As Boolean
            Return Target.HasValue(ctx)
        End Function

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New({"tanh", "hyperbolic-tangent"}, 1, 1)
            End Sub

            Public Overrides Function Create(node As TermNode) As Internals.Term
                Return New HyperbolicTangent(node)
            End Function

        End Class

    End Class

End Namespace
