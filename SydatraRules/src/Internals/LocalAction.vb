' Describes a local action registered on a factory: the inclusive range of sub-action positions
' where it may appear and the factory that builds it. When no factory is given, a shared default
' factory is used, whose actions pass their own node to the context's ExecuteBlock.
Namespace Internals
    Friend NotInheritable Class LocalAction

        Friend Sub New(minIndex As Integer, maxIndex As Integer, factory As ActionFactory)
            Me.Factory = If(factory, [Default].Factory.Instance)
            Me.MinIndex = minIndex
            Me.MaxIndex = maxIndex
        End Sub

        Friend ReadOnly Factory As ActionFactory
        Friend ReadOnly MinIndex As Integer
        Friend ReadOnly MaxIndex As Integer

        Friend Function IsValidIndex(index As Integer) As Boolean
            ' Both ends are inclusive; e.g. MinIndex 0 and MaxIndex 2 accept 0, 1 and 2, and a
            ' range of 0 to -1 accepts nothing.
            If index < Me.MinIndex OrElse index > Me.MaxIndex Then
                Return False
            Else
                Return True
            End If
        End Function

        Private NotInheritable Class [Default]
            Inherits ActionBase

            Private Sub New(node As TreeNode)
                MyBase.New(node)
            End Sub

            ' ............

            Protected Overrides Function Execute(ctx As Context) As Control
                Return ctx.ExecuteBlock(Me.Node)
            End Function

            ' ------------------------------------------------------------

            Friend NotInheritable Class Factory
                Inherits LocalActionFactory

                Friend Sub New()
                    ' Allows no sub-terms and from zero up to Integer.MaxValue sub-actions.
                    MyBase.New(0, 0, 0, Integer.MaxValue)
                End Sub

                ''' <summary>
                ''' One shared instance serves every LocalAction created without its own factory.
                ''' </summary>
                Private Shared _Instance As New Factory
                Friend Shared ReadOnly Property Instance As Factory
                    Get
                        Return _Instance
                    End Get
                End Property

                Public Overrides Function Create(node As TreeNode) As Action
                    Return New [Default](node)
                End Function

            End Class

            ' ------------------------------------------------------------

        End Class

    End Class

End Namespace
