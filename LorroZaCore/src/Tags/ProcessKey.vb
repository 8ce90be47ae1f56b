' Compiles and evaluates Boolean tag expressions that combine tag names with and, or, not,
' parentheses, and calls such as isstage(x), with text between '#' pairs ignored.
' ExpressionEngine.Compile tokenizes the text, then a recursive-descent parser turns the tokens
' into a tree of ExpressionNode subclasses. Keywords are resolved through case-insensitive maps of
' factory objects. The result is an Expression that holds the tree's root plus the plain tag names
' the parser met. Evaluating walks the tree against an ExpressionContext, whose tags, entity
' process and group ids answer the leaves. Errors in the text raise SyntaxException while
' compiling.
Imports System
Imports System.Text.RegularExpressions
Imports Sydatra
Imports Sydatra.Core
Imports Sydatra.Data
Imports Sydatra.Data.Audit
Imports Sydatra.Logging
Imports LorroZa.Core.Data

Namespace Tags

  ' Expression Function(s)
  '
  ' isstage(name) : True if the Stage of the current entity's Process matches the given name
  ' iskey(name) : True if the Key of the current entity's Process matches the given name
  ' isMember(group) : True if the current Identity is a Member of the given Group
  ' isAdmin : True if the current Identity is a member of the Administrator or System Administrator Groups
  '

#Region " Expressions "

  ' Represents a compiled Expression
  Public NotInheritable Class Expression

#Region " Instance Class "

    ' The root node of the parsed Expression
    Private ReadOnly Node As ExpressionNode

    '##################################################################################################################
    '# Properties
    '##################################################################################################################

#Region " Properties "

    ' Collection of Tags referenced by the Expression
    Public ReadOnly Property References() As TagSet

#End Region

    '##################################################################################################################
    '# Constructor
    '##################################################################################################################

#Region " Constructor "

    ''' <summary>
    ''' Built by ExpressionEngine.Compile, which pairs the parsed root with the tag names recorded
    ''' during parsing.
    ''' </summary>
    Friend Sub New(ByVal node As ExpressionNode, ByVal refs As TagSet)
      Me.Node = node
      Me.References = refs
    End Sub

#End Region

    '##################################################################################################################
    '# Evaluate
    '##################################################################################################################

#Region " Evaluate "

    ' Evaluate the Expression using the given Entity
    Public Function Evaluate(ByVal ent As EntityBase) As Boolean
      ' Builds a new ExpressionContext from the entity on every call; the other overload lets a
      ' caller reuse one context across several expressions.
      Return Me.Node.Evaluate(New ExpressionContext(ent))
    End Function

    ' Evaluate the Expression using the given ExpressionContext
    Public Function Evaluate(ByVal ctx As ExpressionContext) As Boolean
      Return Me.Node.Evaluate(ctx)
    End Function

#End Region

    '##################################################################################################################
    '# ToString
    '##################################################################################################################

#Region " ToString "

    ' Get the String representation
    Public Overrides Function ToString() As String
      ' Rebuilds text from the tree with every operator fully parenthesized, so "a and b or c"
      ' prints as "(a and (b or c))", which shows the grouping the parser chose; comments and the
      ' original spacing are not kept.
      Return Me.Node.ToString()
    End Function

#End Region

#End Region

  End Class

#End Region

#Region " Syntax Nodes "


#Region " ExpressionNode "

  ''' <summary>
  ''' A node of the parsed tree; each subclass computes its Boolean only from the context passed to
  ''' Evaluate.
  ''' </summary>
  Friend MustInherit Class ExpressionNode

#Region " Constructor "

    Protected Sub New()
    End Sub

#End Region

    Friend MustOverride Function Evaluate(ByVal ctx As ExpressionContext) As Boolean

  End Class

#End Region

#Region " TagNode "

  ' A single Tag reference
  Friend NotInheritable Class TagNode
    Inherits ExpressionNode

    Private ReadOnly Tag As String

    Friend Sub New(ByVal tag As String)
      Me.Tag = tag
    End Sub

    Friend Overrides Function Evaluate(ByVal ctx As ExpressionContext) As Boolean
      ' A plain tag is true when ctx.Tags contains this name, compared by whatever rules the tag
      ' set applies.
      Return ctx.Tags.Contains(Me.Tag)
    End Function

    Public Overrides Function ToString() As String
      Return Me.Tag
    End Function

  End Class

#End Region

#Region " Binary Operators "

  Friend MustInherit Class BinaryOperator
    Inherits ExpressionNode

    Protected ReadOnly Left As ExpressionNode
    Protected ReadOnly Right As ExpressionNode

    Protected Sub New(ByVal left As ExpressionNode, ByVal right As ExpressionNode)
      Me.Left = left
      Me.Right = right
    End Sub

  End Class

  ''' <summary>
  ''' Lets the parser build an operator node from its keyword without naming the concrete class;
  ''' Keyword is also the lookup key in the map.
  ''' </summary>
  Friend MustInherit Class BinaryOperatorFactory

    Friend ReadOnly Property Keyword As String

    Protected Sub New(ByVal keyword As String)
      Me.Keyword = keyword
    End Sub

    Friend MustOverride Function Create(ByVal left As ExpressionNode, ByVal right As ExpressionNode) As BinaryOperator

  End Class

  ''' <summary>
  ''' Lookup ignores case, so "AND", "And" and "and" all pick the same factory; registering a second
  ''' factory with an existing keyword would make Dictionary.Add throw.
  ''' </summary>
  Friend NotInheritable Class BinaryOperatorMap
    Inherits Dictionary(Of String, BinaryOperatorFactory)

    Friend Sub New()
      MyBase.New(StringComparer.OrdinalIgnoreCase)
      Me.Add(New OperatorAND.Factory())
      Me.Add(New OperatorOR.Factory())
    End Sub

    Private Overloads Sub Add(ByVal factory As BinaryOperatorFactory)
      MyBase.Add(factory.Keyword, factory)
    End Sub

  End Class

  Friend NotInheritable Class OperatorAND
    Inherits BinaryOperator

    Friend Sub New(ByVal left As ExpressionNode, ByVal right As ExpressionNode)
      MyBase.New(left, right)
    End Sub

    Friend Overrides Function Evaluate(ByVal ctx As ExpressionContext) As Boolean
      ' AndAlso skips the right side when the left is false, so a right operand such as an
      ' ismember lookup is then not evaluated.
      Return Me.Left.Evaluate(ctx) AndAlso Me.Right.Evaluate(ctx)
    End Function

    Public Overrides Function ToString() As String
      Return String.Format("({0} and {1})", Me.Left, Me.Right)
    End Function

    Friend NotInheritable Class Factory
      Inherits BinaryOperatorFactory

      Friend Sub New()
        MyBase.New("and")
      End Sub

      Friend Overrides Function Create(ByVal left As ExpressionNode, ByVal right As ExpressionNode) As BinaryOperator
        Return New OperatorAND(left, right)
      End Function

    End Class

  End Class

  Friend NotInheritable Class OperatorOR
    Inherits BinaryOperator

    Friend Sub New(ByVal left As ExpressionNode, ByVal right As ExpressionNode)
      MyBase.New(left, right)
    End Sub

    Friend Overrides Function Evaluate(ByVal ctx As ExpressionContext) As Boolean
      ' OrElse stops as soon as the left side is true.
      Return Me.Left.Evaluate(ctx) OrElse Me.Right.Evaluate(ctx)
    End Function

    Public Overrides Function ToString() As String
      Return String.Format("({0} or {1})", Me.Left, Me.Right)
    End Function

    Friend NotInheritable Class Factory
      Inherits BinaryOperatorFactory

      Friend Sub New()
        MyBase.New("or")
      End Sub

      Friend Overrides Function Create(ByVal left As ExpressionNode, ByVal right As ExpressionNode) As BinaryOperator
        Return New OperatorOR(left, right)
      End Function

    End Class

  End Class

#End Region

#Region " Unary Operators "

  Friend MustInherit Class UnaryOperator
    Inherits ExpressionNode

    Protected ReadOnly Target As ExpressionNode

    Protected Sub New(ByVal target As ExpressionNode)
      Me.Target = target
    End Sub

  End Class

  Friend MustInherit Class UnaryOperatorFactory

    Friend ReadOnly Property Keyword As String

    Protected Sub New(ByVal keyword As String)
      Me.Keyword = keyword
    End Sub

    Friend MustOverride Function Create(ByVal target As ExpressionNode) As UnaryOperator

  End Class

  Friend NotInheritable Class UnaryOperatorMap
    Inherits Dictionary(Of String, UnaryOperatorFactory)

    ''' <summary>
    ''' Holds only "not", also matched case-insensitively.
    ''' </summary>
    Friend Sub New()
      MyBase.New(StringComparer.OrdinalIgnoreCase)
      Me.Add(New OperatorNOT.Factory())
    End Sub

    Private Overloads Sub Add(ByVal factory As UnaryOperatorFactory)
      MyBase.Add(factory.Keyword, factory)
    End Sub

  End Class

  Friend NotInheritable Class OperatorNOT
    Inherits UnaryOperator

    Friend Sub New(ByVal target As ExpressionNode)
      MyBase.New(target)
    End Sub

    Friend Overrides Function Evaluate(ByVal ctx As ExpressionContext) As Boolean
      Return Not Me.Target.Evaluate(ctx)
    End Function

    Public Overrides Function ToString() As String
      Return String.Format("(not {0})", Me.Target)
    End Function

    Friend NotInheritable Class Factory
      Inherits UnaryOperatorFactory

      Friend Sub New()
        MyBase.New("not")
      End Sub

      Friend Overrides Function Create(ByVal target As ExpressionNode) As UnaryOperator
        Return New OperatorNOT(target)
      End Function

    End Class

  End Class

#End Region

#Region " Functions "

  ''' <summary>
  ''' Keeps the function name as written and the raw text between its parentheses; ToString rebuilds
  ''' "name(param)" from them.
  ''' </summary>
  Friend MustInherit Class FunctionNode
    Inherits ExpressionNode

    Protected ReadOnly Keyword As String
    Protected ReadOnly Parameter As String

    Friend Sub New(ByVal keyword As String, ByVal parameter As String)
      Me.Keyword = keyword
      Me.Parameter = parameter
    End Sub

    Public Overrides Function ToString() As String
      Return String.Format("{0}({1})", Me.Keyword, Me.Parameter)
    End Function

  End Class

  Friend MustInherit Class FunctionFactory

    Friend ReadOnly Property Keyword As String

    Protected Sub New(ByVal keyword As String)
      Me.Keyword = keyword
    End Sub

    Friend MustOverride Function Create(ByVal keyword As String, ByVal parameter As String) As FunctionNode

  End Class

  ''' <summary>
  ''' These are the only names ParseFunction accepts, matched ignoring case; any other name before
  ''' "(" fails as an unknown function.
  ''' </summary>
  Friend NotInheritable Class FunctionMap
    Inherits Dictionary(Of String, FunctionFactory)

    Friend Sub New()
      MyBase.New(StringComparer.OrdinalIgnoreCase)
      Me.Add(New IsAdmin.Factory())
      Me.Add(New IsMember.Factory())
      Me.Add(New IsKey.Factory())
      Me.Add(New IsStage.Factory())
      Me.Add(New IsStatus.Factory())
    End Sub

    Private Overloads Sub Add(ByVal factory As FunctionFactory)
      MyBase.Add(factory.Keyword, factory)
    End Sub

  End Class

  ' isstage(name)
  Friend NotInheritable Class IsStage
    Inherits FunctionNode

    Friend Sub New(ByVal keyword As String, ByVal parameter As String)
      MyBase.New(keyword, parameter)
      ' The stage name is checked while compiling, so an expression naming an unknown stage fails
      ' with SyntaxException instead of later evaluating to false.
      If Not Processes.ProcessNode.Exists(parameter) Then
        Throw New SyntaxException("IsStage: Process Stage not found: {0}", parameter)
      End If
    End Sub

    Friend Overrides Function Evaluate(ByVal ctx As ExpressionContext) As Boolean
      ' Compares the CustomId of the entity's current stage with the parameter, ignoring case.
      Return String.Equals(ctx.Entity.Process.Stage.CustomId, Me.Parameter, StringComparison.OrdinalIgnoreCase)
    End Function

    Friend NotInheritable Class Factory
      Inherits FunctionFactory

      Friend Sub New()
        MyBase.New("isstage")
      End Sub

      Friend Overrides Function Create(ByVal keyword As String, ByVal parameter As String) As FunctionNode
        Return New IsStage(keyword, parameter)
      End Function

    End Class

  End Class

  ' iskey(name)
  Friend NotInheritable Class IsKey
    Inherits FunctionNode

    Friend Sub New(ByVal keyword As String, ByVal parameter As String)
      MyBase.New(keyword, parameter)
      ' Same compile-time check as isstage, applied to the key name.
      If Not Processes.ProcessNode.Exists(parameter) Then
        Throw New SyntaxException("IsKey: Process Key not found: {0}", parameter)
      End If
    End Sub

    Friend Overrides Function Evaluate(ByVal ctx As ExpressionContext) As Boolean
      ' Compares the CustomId of the process key with the parameter, ignoring case.
      Return String.Equals(ctx.Entity.Process.Key.CustomId, Me.Parameter, StringComparison.OrdinalIgnoreCase)
    End Function

    Friend NotInheritable Class Factory
      Inherits FunctionFactory

      Friend Sub New()
        MyBase.New("iskey")
      End Sub

      Friend Overrides Function Create(ByVal keyword As String, ByVal parameter As String) As FunctionNode
        Return New IsKey(keyword, parameter)
      End Function

    End Class

  End Class

  ' ismember(group)
  Friend NotInheritable Class IsMember
    Inherits FunctionNode

    Friend Sub New(ByVal keyword As String, ByVal parameter As String)
      MyBase.New(keyword, parameter)
      ' The group must exist when the expression is compiled.
      If Security.Group.LoadByName(parameter) Is Nothing Then
        Throw New SyntaxException("IsMember: Group not found: {0}", parameter)
      End If
    End Sub

    Friend Overrides Function Evaluate(ByVal ctx As ExpressionContext) As Boolean
      ' The group is looked up again on every evaluation, so a group that disappears after
      ' compiling makes this return false rather than throw.
      Dim grp As Security.Group = Security.Group.LoadByName(Me.Parameter)
      If grp Is Nothing Then Return False
      Return ctx.GroupIDs.Contains(grp.Id)
    End Function

    Friend NotInheritable Class Factory
      Inherits FunctionFactory

      Friend Sub New()
        MyBase.New("ismember")
      End Sub

      Friend Overrides Function Create(ByVal keyword As String, ByVal parameter As String) As FunctionNode
        Return New IsMember(keyword, parameter)
      End Function

    End Class

  End Class

  ' isadmin
  Friend NotInheritable Class IsAdmin
    Inherits FunctionNode

    Friend Sub New(ByVal keyword As String, ByVal parameter As String)
      ' isadmin ignores its parameter; whatever stands between the parentheses is kept only for
      ' ToString.
      MyBase.New(keyword, parameter)
    End Sub

    Friend Overrides Function Evaluate(ByVal ctx As ExpressionContext) As Boolean
      ' True if the context's group ids include either the Administrators or the System
      ' Administrators group id.
      Return ctx.GroupIDs.Contains(Security.Group.GetAdministratorsID()) OrElse ctx.GroupIDs.Contains(Security.Group.GetSystemAdministratorsID())
    End Function

    Friend NotInheritable Class Factory
      Inherits FunctionFactory

      Friend Sub New()
        MyBase.New("isadmin")
      End Sub

      Friend Overrides Function Create(ByVal keyword As String, ByVal parameter As String) As FunctionNode
        Return New IsAdmin(keyword, parameter)
      End Function

    End Class

  End Class

#End Region

#End Region

#Region " Exceptions "

  Public NotInheritable Class SyntaxException
    Inherits CoreException

    Public Sub New(ByVal msg As String, ByVal ParamArray args() As Object)
      MyBase.New(msg, args)
    End Sub

  End Class

#End Region

  Public NotInheritable Class ExpressionEngine

#Region " Shared Class "


    ''' <summary>
    ''' The keyword maps are shared, read-only statics; all parse state lives on the per-compile
    ''' instance below.
    ''' </summary>
    Private Shared ReadOnly Functions As New FunctionMap()

    Private Shared ReadOnly BinaryOperators As New BinaryOperatorMap()

    Private Shared ReadOnly UnaryOperators As New UnaryOperatorMap()

    Private Shared ReadOnly Log As ILog = LogManager.GetLogger(Of ExpressionEngine)()

#End Region

#Region " Instance Class "

    ''' <summary>
    ''' Points at the next unconsumed token; Parse and ParseSub advance it as they go.
    ''' </summary>
    Private Index As Integer ' Current Token index
    ''' <summary>
    ''' Counts open "(" so that Parse can tell whether a ")" closes a group (Depth &gt; 0) or has no
    ''' match (Depth 0).
    ''' </summary>
    Private Depth As Integer ' Nesting depth of parenthesis
    Private ReadOnly Tokens As New List(Of String) ' Tokenized Expression text
    ''' <summary>
    ''' Receives each plain tag name that ParseSub meets; function calls are not added.
    ''' </summary>
    Private ReadOnly References As New TagSet() ' Used Tag(s)

#Region " Constructor "

    Private Sub New(ByVal text As String)
      ' Tokenizing happens here, so an unclosed comment or function call raises SyntaxException
      ' from Compile before any parsing.
      Me.Tokenize(text)
    End Sub

#End Region

#Region " Compile "

    ' Parse the given Expression text and compile into an Expression
    Public Shared Function Compile(ByVal text As String) As Expression
      ' A new engine per call keeps Index, Depth and the token list private to this compile; the
      ' top-level Parse consumes every token or throws.
      Dim engine As New ExpressionEngine(text)
      Dim root As ExpressionNode = engine.Parse()
      Return New Expression(root, engine.References)
    End Function

#End Region

    ''' <summary>
    ''' Only the operators "and", "or" and "not" count; function names such as isadmin are not
    ''' reported as keywords.
    ''' </summary>
    Public Shared Function IsKeyword(ByVal name As String) As Boolean
      Return BinaryOperators.ContainsKey(name) OrElse UnaryOperators.ContainsKey(name)
    End Function

#Region " Parse "

#Region " Parse "

    ' Parse the Expression tokens
    Private Function Parse() As ExpressionNode

      ' Check for Syntax Error(s)
      If Me.Index >= Me.Tokens.Count Then
        ' Empty text, text that is only a comment, or a trailing operator as in "a and" all land
        ' here.
        Throw New SyntaxException("Incomplete expression.")
      End If

      ' Parse Subexpression
      ' Will nest Parse() call when "(" encountered
      Dim left As ExpressionNode = Me.ParseSub()

      ' Iterate the current element
      If Me.Index >= Me.Tokens.Count Then Return left ' At the end of the Expression

      Dim token As String = Me.Tokens(Me.Index)

      ' Test for end of Nested Expression
      If token.Equals(")") Then
        ' Inside parentheses the ")" is left unconsumed for ParseSub, which checks and consumes
        ' it; at depth 0 it has no matching "(".
        If Me.Depth > 0 Then Return left ' Parenthesis closed
        Throw New SyntaxException("Unexpected: ')'")
      End If

      ' Test for Binary Operator(s)
      Dim factory As BinaryOperatorFactory = Nothing
      If Not BinaryOperators.TryGetValue(token, factory) Then
        ' Two operands in a row, as in "a b", fail here.
        throw new SyntaxException("Expected operator: '{0}'", token)
      End If

      ' Recurse to get right argument
      Me.Index += 1
      ' Recursing into Parse rather than ParseSub groups operators to the right with no precedence
      ' between them: "a or b and c" becomes (a or (b and c)) and "a and b or c" becomes (a and (b
      ' or c)); parentheses are the only way to force another grouping.
      Dim right As ExpressionNode = Me.Parse()

      ' Create an instance of a Binary Operator
      Return factory.Create(left, right)

    End Function

    ' Parses a Subexpression
    ' Will recurse " ()" and get passed by Parse
    Private Function ParseSub() As ExpressionNode

      ' Check for Syntax Error(s)
      If Me.Index >= Me.Tokens.Count Then
        Throw New SyntaxException("Incomplete expression.")
      End If

      ' Get current Token
      Dim token As String = Me.Tokens(Me.Index)
      ' The cases below are checked in order: "(" group, stray ")", a binary operator where an
      ' operand belongs, a unary operator, a function call (any token containing "("), and
      ' otherwise a plain tag. A bare word such as isadmin without parentheses therefore becomes a
      ' tag.
      Dim factory As UnaryOperatorFactory

      ' Handle Nested Expression
      If token.Equals("(") Then
        ' Depth rises before the inner Parse, so a ")" met inside is taken as the close of this
        ' group.
        Me.Depth += 1
        Me.Index += 1
        Dim sub_left As ExpressionNode = Me.Parse()
        If Me.Index >= Me.Tokens.Count Then
          Throw New SyntaxException("Expected: ')'")
        End If
        If Me.Tokens(Me.Index).Equals(")") Then
          Me.Depth -= 1
        Else
          Throw New SyntaxException("Expected ')', found: '{0}'.", Me.Tokens(Me.Index))
        End If
        ' Consumes the ")" and returns the inner tree as a single operand.
        Me.Index += 1
        Return sub_left
      End If

      ' Check for unexpected tokens
      If token.Equals(")") Then
        throw new SyntaxException("Unexpected: ')', depth={0}", Me.Depth)
      End If

      ' Disallow Binary Operator(s)
      If ExpressionEngine.BinaryOperators.ContainsKey(token) Then
        ' Rejects an operator at the start of an operand, as in "and a" or "a and or b".
        throw new SyntaxException("Unexpected operator: '{0}'", token)
      End If

      ' Handle Unary Operator(s)
      factory = Nothing
      If ExpressionEngine.UnaryOperators.TryGetValue(token, factory) Then
        Me.Index += 1
        ' Recursing into ParseSub makes not apply to the next single operand only: "not a and b"
        ' gives ((not a) and b), and "not not a" nests twice.
        Dim um_right As ExpressionNode = Me.ParseSub()
        Return factory.Create(um_right)
      End If

      ' Advance Index now that the token has been processed
      Me.Index += 1

      ' Detect function call (for internal functions)
      If token.Contains("(") Then Return ParseFunction(token)

      ' Record the scalar
      Me.References.Add(token)


      ' Return a Tag expression
      Return New TagNode(token)

    End Function

    ' Called by ParseSub to parse an internal function call
    Private Function ParseFunction(ByVal token As String) As ExpressionNode
      Dim keyword As String
      Dim parameter As String
      Dim paramStart As Integer = token.IndexOf("("c)
      If paramStart < 0 Then
        keyword = token
        parameter = Nothing
      Else
        keyword = token.Substring(0, paramStart)
        ' The tokenizer delivers a call as one token, so "iskey(abc)" (length 10, "(" at 5) splits
        ' into keyword "iskey" and parameter Substring(6, 3) = "abc", dropping the closing ")".
        parameter = token.Substring(paramStart + 1, token.Length - paramStart - 2)
      End If
      If String.IsNullOrWhiteSpace(keyword) Then
        throw new SyntaxException("Expected function name: {0}", token)
      End If

      Dim factory As FunctionFactory = Nothing
      If Functions.TryGetValue(keyword, factory) Then
        ' The node's constructor may itself validate the parameter and throw SyntaxException, for
        ' example for an unknown stage, key or group.
        Return factory.Create(keyword, parameter)
      End If

      Throw New SyntaxException("Unknown function: {0}", keyword)
    End Function

#End Region

#Region " Tokenize "

    ' Separate the text into tokens
    Private Sub Tokenize(ByVal text As String)
      Dim buff As New System.Text.StringBuilder()
      ' True between a pair of "#" characters; both marks and everything between them are dropped.
      Dim comment As Boolean = False
      ' True after "name(" until the next ")"; meanwhile every character, including spaces and
      ' "#", goes into the function token.
      Dim nested As Boolean = False

      ' For "not (a or isstage(Review)) #x#" the tokens are: not, (, a, or, isstage(Review), ).
      For i As Integer = 0 To text.Length - 1
        Dim ch As Char = text.Chars(i)
        If comment Then
          If ch = "#"c Then
            ' End of comment, reset
            comment = False
          End If
        ElseIf nested Then
          buff.Append(ch)
          If ch = ")"c Then
            Me.AddToken(buff)
            nested = False
          End If
        ElseIf Char.IsWhiteSpace(ch) Then
          If buff.Length > 0 Then
            Me.AddToken(buff) ' Tokenize
          End If
        ElseIf ch = "("c Then
          ' A "(" right after a word starts a function-call token, while a "(" with an empty
          ' buffer becomes a grouping token of its own.
          If buff.Length > 0 Then
            ' Capture function parentheses "name(a)"
            buff.Append(ch)
            nested = True
          Else
            ' Not part of buffer
            Me.Tokens.Add(ch.ToString())
          End If
        ElseIf ch = ")"c Then
          ' A ")" outside a call flushes any pending word, then waits in the buffer until the next
          ' flush (whitespace, "#", another ")" or end of text) emits it as its own token.
          If buff.Length > 0 Then
            Me.AddToken(buff) ' Tokenize
          End If
          buff.Append(ch)
        ElseIf ch = "#"c Then
          If buff.Length > 0 Then
            Me.AddToken(buff) ' Tokenize
          End If
          comment = True ' Enter comment mode
        Else
          buff.Append(ch)
        End If
      Next

      ' Syntax check
      If comment Then
        ' An odd number of "#" marks leaves comment mode on at the end.
        throw new SyntaxException("Comments not closed.")
      End If
      If nested Then
        throw new SyntaxException("Function not closed.")
      End If

      ' Add the last item if found
      If buff.Length > 0 Then
        ' Emits a final word or ")" that no delimiter followed.
        Me.AddToken(buff)
      End If

      ' Diag
      If Log.IsDebugEnabled() Then
        For Each tok As String In Me.Tokens
          Log.DebugFormat("token: {0}", tok)
        Next
      End If

    End Sub

    ' Convert the Buffer to a Token
    Private Sub AddToken(ByVal buf As Text.StringBuilder)
      Me.Tokens.Add(buf.ToString())
      ' Clearing lets the same builder collect the next token.
      buf.Clear() ' Reset for the next token
    End Sub

#End Region

#End Region

#End Region

  End Class

End Namespace
