' Records the range of sub-term positions where a local keyword is valid, together with the
' factory that builds its Term. There are two built-in factories. The two-argument constructor
' uses LocalString, which formats the node's own text with its sub-terms through Context.Format.
' The three-argument constructor uses LocalProxy when no factory is given, and LocalProxy resolves
' to the node's single sub-term.
Namespace Internals

    ''' <summary>
    ''' Describes a local sub-term definition, which is valid within a range of sub-term indexes.
    ''' </summary>
    Friend NotInheritable Class LocalTerm

        ''' <summary>
        ''' Factory is never Nothing, because each constructor fills it with either the passed
        ''' factory or a built-in one.
        ''' </summary>
        Friend ReadOnly Factory As TermFactory
        Friend ReadOnly MinIndex As Integer
        Friend ReadOnly MaxIndex As Integer

        Friend Sub New(ByVal minIndex As Integer, ByVal maxIndex As Integer)
            Me.Factory = LocalString.Factory.Instance
            Me.MinIndex = minIndex
            Me.MaxIndex = maxIndex
        End Sub

        Friend Sub New(ByVal minIndex As Integer, ByVal maxIndex As Integer, ByVal factory As TermFactory)
            ' Without a custom factory the term simply passes through to its one sub-term.
            Me.Factory = If(factory, LocalProxy.Factory.Instance)
            Me.MinIndex = minIndex
            Me.MaxIndex = maxIndex
        End Sub

        ''' <summary>
        ''' Both bounds are inclusive: with MinIndex 0 and MaxIndex 2, indexes 0, 1 and 2 pass and 3
        ''' fails.
        ''' </summary>
        Friend Function IsValidIndex(ByVal index As Integer) As Boolean
            If index < Me.MinIndex OrElse index > Me.MaxIndex Then
                Return False
            End If
            Return True
        End Function

        ''' <summary>
        ''' Resolves to the first subordinate term of the node
        ''' </summary>
        Private NotInheritable Class LocalProxy
            Inherits TermProxy

            Private Sub New(ByVal node As TreeNode)
                MyBase.New(node)
            End Sub

            Protected Overrides Function GetTarget(ByVal ctx As Context) As Term
                ' The factory passes 1, 1 as its sub-term limits, so index 0 is the only sub-term
                ' expected here.
                Return Node.SubTerms(0)
            End Function

            Friend NotInheritable Class Factory
                Inherits LocalTermFactory

                Friend Shared ReadOnly Property Instance As New Factory

                Friend Sub New()
                    MyBase.New(1, 1)
                End Sub

                Public Overrides Function Create(ByVal node As TreeNode) As Term
                    Return New LocalProxy(node)
                End Function
            End Class
        End Class

        ''' <summary>
        ''' Resolves to the formatted text of the node
        ''' </summary>
        Private NotInheritable Class LocalString
            Inherits StringTerm

            Private Sub New(ByVal node As TreeNode)
                MyBase.New(node)
            End Sub

            Protected Overrides Function GetStringValue(ByVal ctx As Context) As String
                ' The node's text, format attribute or value is used as the format and its
                ' sub-terms as the arguments; when none of those is present, the first sub-term
                ' supplies the format.
                Return ctx.Format(Node, Node.SubTerms)
            End Function

            Friend NotInheritable Class Factory
                Inherits LocalTermFactory

                Public Shared ReadOnly Property Instance As New Factory

                Friend Sub New()
                    ' Accepts anywhere from zero sub-terms up to Integer.MaxValue.
                    MyBase.New(0, Integer.MaxValue)
                End Sub

                Public Overrides Function Create(ByVal node As TreeNode) As Term
                    Return New LocalString(node)
                End Function
            End Class
        End Class

    End Class
End Namespace
