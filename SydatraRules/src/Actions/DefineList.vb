' Builds a typed list for the node's data type and defines it under the node's ID in the context's
' list store. CreateList first checks whether the node is marked as context, and allows that only
' in the global scope. It then picks the concrete list class by DataType and passes it a new node
' that wraps this one with its sub-terms. The nested ListItems term exists so the factory can
' register an "items" local term.
Imports Sydatra.Rules.Internals
Imports Sydatra.Rules.Terms

Namespace Actions
    ''' <summary>
    ''' Defines a new typed list in the specified scope. 
    ''' </summary>
    Friend NotInheritable Class DefineList
        Inherits ActionBase

        Friend NotInheritable Class Factory
            Inherits ActionFactory

            Friend Sub New()
                MyBase.New("define-list", 0, 1)
                ' Registering "items" with the ListItems factory lets rules write an items term on
                ' this action.
                Me.RegisterLocalTerm("items", ListItems.Factory.Instance)
            End Sub

            Public Overrides Function Create(node As TreeNode) As Internals.Action
                Return New DefineList(node)
            End Function
        End Class

        Private ReadOnly ID As String
        Private ReadOnly Type As DataType

        Private Sub New(node As TreeNode)
            MyBase.New(node)

            Me.ID = node.GetID()
            Me.Type = node.GetDataType()
        End Sub

        Protected Overrides Function Execute(ctx As Context) As Control
            Dim lst As IListTerm = CreateList(ctx)

            ctx.Lists.Define(Me.Node, Me.ID, lst)

            Return Internals.Control.Continue
        End Function

        Private Function CreateList(ctx As Context) As IListTerm
            Dim gl As Boolean = Me.Node.IsContext()
            ' A context list defined outside the global scope is rejected before any list is
            ' built.
            If (gl AndAlso Not ctx.ScopeStack.IsGlobal(Me.Node)) Then
                Throw New RuleException(Me.Node, My.Resources.ERR_LIST_CONTEXT_NOT_ALLOWED)
            End If

            ' Each list constructor receives this wrapper node, which carries the action node's
            ' sub-terms, along with the ID and the context flag.
            Dim n As New TreeNode(Me.Node, Me.Node.SubTerms)
            Dim list As IListTerm
            Select Case Me.Type
                Case DataType.Boolean
                    list = New BooleanList(ctx, n, Me.ID, gl)
                Case DataType.Date
                    list = New DateList(ctx, n, Me.ID, gl)
                Case DataType.Decimal
                    list = New DecimalList(ctx, n, Me.ID, gl)
                Case DataType.Integer
                    list = New IntegerList(ctx, n, Me.ID, gl)
                Case DataType.Long
                    list = New LongList(ctx, n, Me.ID, gl)
                Case DataType.String
                    list = New StringList(ctx, n, Me.ID, gl)
                ' Only boolean, date, decimal, integer, long and string lists are supported. Any
                ' other data type raises ERR_LIST_INVALID_TYPE.
                Case Else
                    Throw New RuleException(Me.Node, My.Resources.ERR_LIST_INVALID_TYPE, Me.Type)
            End Select

            Return list
        End Function

        ''' <summary>
        ''' ListItems can only be created through its shared factory instance, because its
        ''' constructor is private.
        ''' </summary>
        Private NotInheritable Class ListItems
            Inherits StringTerm

            Private Sub New(node As TreeNode)
                MyBase.New(node)
            End Sub

            Public Overrides Function GetString(ctx As Context) As String
                Throw New NotImplementedException()
            End Function

            Friend NotInheritable Class Factory
                Inherits TermFactory

                Friend Shared ReadOnly Property Instance As Factory = New Factory()

                Friend Sub New()
                    MyBase.New(1, Integer.MaxValue)
                End Sub

                Public Overrides Function Create(node As TreeNode) As Internals.Term
                    Return New ListItems(node)
                End Function

            End Class

        End Class
    End Class
End Namespace
