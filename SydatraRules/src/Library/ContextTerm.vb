' Rule term that reads and writes a typed value held in the evaluation context, under an ID taken
' from its tree node. On construction it picks one inner term that matches the node's declared
' data type. That inner term does the actual get and set against the context, and GetTarget hands
' it to the proxy base on every evaluation. An unsupported data type fails when the term is built,
' not later when it is evaluated.
Imports Sydatra.Rules.Internals

Namespace Library
Friend NotInheritable Class ContextTerm
    Inherits TermProxy

    Friend NotInheritable Class Factory
        Inherits TermFactory

        Friend Sub New()
            MyBase.New("context")
            ' This factory is flagged restricted; what that limits is decided inside TermFactory.
            IsRestricted = True
        End Sub

        Public Overrides Function Create(ByVal node As TreeNode) As Term
            Return New ContextTerm(node)
        End Function

    End Class

    ''' <summary>
    ''' The context key shared with the inner target term. It is read from the node once, so every
    ''' get and set uses the same key.
    ''' </summary>
    Private ReadOnly ID As String
    ''' <summary>
    ''' Built once per node and reused for every context. It therefore holds no per-evaluation
    ''' state; the value itself lives in the context.
    ''' </summary>
    Private ReadOnly Target As Term

    Private Sub New(ByVal node As TreeNode)
        MyBase.New(node)
        ' ID must be assigned before CreateTarget runs, because CreateTarget passes it into each
        ' inner term's constructor.
        ID = node.GetID
        Target = CreateTarget(node.GetDataType)
    End Sub

    ''' <summary>
    ''' Maps the node's data type to the matching inner term. Node is already usable here because
    ''' the base constructor ran first.
    ''' </summary>
    Private Function CreateTarget(ByVal type As DataType) As Term
        Select Case type
            Case DataType.Boolean : Return New BooleanValue(Node, ID)
            Case DataType.Date : Return New DateValue(Node, ID)
            Case DataType.Decimal : Return New DecimalValue(Node, ID)
            Case DataType.Integer : Return New IntegerValue(Node, ID)
            Case DataType.Long : Return New LongValue(Node, ID)
            Case DataType.String : Return New StringValue(Node, ID)
            ' Any other DataType value aborts term creation with a RuleException that names the
            ' offending type.
            Case Else : Throw New RuleException(Node, My.Resources.ERR_VAR_INVALID_TYPE, type)
        End Select
    End Function

    ''' <summary>
    ''' The ctx argument is ignored: the same inner term serves every evaluation.
    ''' </summary>
    Protected Overrides Function GetTarget(ByVal ctx As Context) As Term
        Return Target
    End Function

    ''' <summary>
    ''' Each inner class binds one data type to the context's typed accessors for the same ID. The
    ''' classes differ only in the type they read and write.
    ''' </summary>
    Private NotInheritable Class BooleanValue
        Inherits BooleanTerm

        Private ReadOnly Property ID As String

        Friend Sub New(ByVal node As TreeNode, ByVal id As String)
            MyBase.New(node)
            Me.ID = id
        End Sub

        ''' <summary>
        ''' Evaluates the right-hand term as a Boolean in the same context and stores whatever it
        ''' yields under ID. Any conversion therefore happens in that term before the context sees
        ''' the value.
        ''' </summary>
        Public Overrides Sub AssignTo(ByVal ctx As Context, ByVal that As Term)
            ctx.SetBoolean(ID, that.GetBoolean(ctx))
        End Sub

        Protected Overrides Function GetBooleanValue(ByVal ctx As Context) As Boolean?
            Return ctx.GetBoolean(ID)
        End Function

    End Class

    Private NotInheritable Class DateValue
        Inherits DateTerm

        Private ReadOnly Property ID As String

        Friend Sub New(ByVal node As TreeNode, ByVal id As String)
            MyBase.New(node)
            Me.ID = id
        End Sub

        Public Overrides Sub AssignTo(ByVal ctx As Context, ByVal that As Term)
            ctx.SetDate(ID, that.GetDate(ctx))
        End Sub

        Protected Overrides Function GetDateValue(ByVal ctx As Context) As Date?
            Return ctx.GetDate(ID)
        End Function

    End Class

    Private NotInheritable Class DecimalValue
        Inherits DecimalTerm

        Private ReadOnly Property ID As String

        Friend Sub New(ByVal node As TreeNode, ByVal id As String)
            MyBase.New(node)
            Me.ID = id
        End Sub

        Public Overrides Sub AssignTo(ByVal ctx As Context, ByVal that As Term)
            ctx.SetDecimal(ID, that.GetDecimal(ctx))
        End Sub

        Protected Overrides Function GetDecimalValue(ByVal ctx As Context) As Decimal?
            Return ctx.GetDecimal(ID)
        End Function

    End Class

    Private NotInheritable Class IntegerValue
        Inherits IntegerTerm

        Private ReadOnly Property ID As String

        Friend Sub New(ByVal node As TreeNode, ByVal id As String)
            MyBase.New(node)
            Me.ID = id
        End Sub

        Public Overrides Sub AssignTo(ByVal ctx As Context, ByVal that As Term)
            ctx.SetInteger(ID, that.GetInteger(ctx))
        End Sub

        Protected Overrides Function GetIntegerValue(ByVal ctx As Context) As Integer?
            Return ctx.GetInteger(ID)
        End Function

    End Class

    Private NotInheritable Class LongValue
        Inherits LongTerm

        Private ReadOnly Property ID As String

        Friend Sub New(ByVal node As TreeNode, ByVal id As String)
            MyBase.New(node)
            Me.ID = id
        End Sub

        Public Overrides Sub AssignTo(ByVal ctx As Context, ByVal that As Term)
            ctx.SetLong(ID, that.GetLong(ctx))
        End Sub

        Protected Overrides Function GetLongValue(ByVal ctx As Context) As Long?
            Return ctx.GetLong(ID)
        End Function

    End Class

    Private NotInheritable Class StringValue
        Inherits StringTerm

        Private ReadOnly Property ID As String

        Friend Sub New(ByVal node As TreeNode, ByVal id As String)
            MyBase.New(node)
            Me.ID = id
        End Sub

        Public Overrides Sub AssignTo(ByVal ctx As Context, ByVal that As Term)
            ctx.SetString(ID, that.GetString(ctx))
        End Sub

        Protected Overrides Function GetStringValue(ByVal ctx As Context) As String
            ' Unlike the other accessors, the string getter takes a second argument, which is
            ' passed here as Nothing.
            Return ctx.GetString(ID, Nothing)
        End Function

    End Class

End Class
End Namespace
