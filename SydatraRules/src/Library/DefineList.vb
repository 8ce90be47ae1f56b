' Declares a typed list at run time. The action reads its ID and data type from the parsed node,
' builds the matching typed list class over the node's sub-terms, and registers it in the
' context's list table. A list marked contextual may only be declared in the global scope. The
' nested factory creates the action for the "define-list" keyword and registers "items" as a local
' term, and the term class behind "items" has no string value of its own.
Imports Sydatra.Rules.Internals


Namespace Library

  Friend NotInheritable Class DefineList
    Inherits ActionBase

    Private ReadOnly ID As String
    Private ReadOnly Type As DataType


    Private Sub New(ByVal node As TreeNode)
      MyBase.New(node)

      Me.ID = node.GetID
      Me.Type = node.GetDataType
    End Sub 'New


    ''' <summary>
    ''' The list is built on each execution, so running the same definition twice calls Define again
    ''' with a new list object. What happens to an existing ID is up to the list table.
    ''' </summary>
    Protected Overrides Function Execute(ByVal ctx As Context) As Control
      Dim list As IListTerm = CreateList(ctx)

      ctx.Lists.Define(Me.Node, Me.ID, list)
      Return Control.Continue
    End Function 'Execute

    Private Function CreateList(ByVal ctx As Context) As IListTerm
      Dim contextual As Boolean = Me.Node.IsContext

      If contextual AndAlso Not ctx.ScopeStack.IsGlobal(Me.Node) Then
        Throw New RuleException(Me.Node, My.Resources.ERR_LIST_CONTEXT_NOT_ALLOWED)
      End If

      ' The new node carries this node's sub-terms and passes Nothing as its last argument. Each
      ' typed list receives it in place of the defining node.
      Dim argsNode As New TreeNode(Me.Node, Me.Node.SubTerms, Nothing)

      Select Case Me.Type
        Case DataType.Boolean : Return New BooleanList(ctx, argsNode, Me.ID, Me.Type, contextual)
        Case DataType.Date : Return New DateList(ctx, argsNode, Me.ID, Me.Type, contextual)
        Case DataType.Decimal : Return New DecimalList(ctx, argsNode, Me.ID, Me.Type, contextual)
        Case DataType.Integer : Return New IntegerList(ctx, argsNode, Me.ID, Me.Type, contextual)
        Case DataType.Long : Return New LongList(ctx, argsNode, Me.ID, Me.Type, contextual)
        Case DataType.String : Return New StringList(ctx, argsNode, Me.ID, Me.Type, contextual)

        ' Any data type other than these six is rejected, and the type is passed to the error
        ' message.
        Case Else
          Throw New RuleException(Me.Node, My.Resources.ERR_LIST_INVALID_TYPE, Me.Type)
      End Select
    End Function 'CreateList


    Friend NotInheritable Class Factory
      Inherits ActionFactory

      Friend Sub New()
        MyBase.New("define-list", 0, 1, 0, 0)

        'Call to define-list should only define which items are allowed to be HardCoded in the list.
        'Hence, only registering them as local and not global so they aren't treated like other term
        'definitions (and don't need to have their ID's fetched from a Term Factory Collection).
        Me.RegisterLocalTerm("items", ListItems.Factory.Instance)
      End Sub 'New

      Public Overloads Overrides Function Create(ByVal node As TreeNode) As Action
        Return New DefineList(node)
      End Function 'Create

    End Class


    Private NotInheritable Class ListItems
      Inherits StringTerm

      Private Sub New(ByVal node As TreeNode)
        MyBase.New(node)
      End Sub 'New

      Protected Overrides Function GetStringValue(ByVal ctx As Context) As String
        Throw New NotSupportedException
      End Function 'GetStringValue


      Friend NotInheritable Class Factory
        Inherits LocalTermFactory

        ''' <summary>
        ''' A single shared factory instance serves every DefineList factory that registers "items".
        ''' </summary>
        Private Shared _Instance As New Factory

        Friend Shared ReadOnly Property Instance As Factory
          Get
            Return _Instance
          End Get
        End Property

        Friend Sub New()
          MyBase.New(1, Integer.MaxValue)
        End Sub 'New

        Public Overrides Function Create(ByVal node As TreeNode) As Term
          Return New ListItems(node)
        End Function 'Create

      End Class

    End Class 'ListItems

  End Class 'DefineList

End Namespace
