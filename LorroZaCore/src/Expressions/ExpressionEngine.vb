Imports LorroZa.Core.Tags


Namespace Expressions


  ''' <summary>
  ''' Recursive-descent parser. Binary operators have no precedence and group to the right: "a and b
  ''' or c" parses as a and (b or c). Only brackets change this.
  ''' </summary>
  Public NotInheritable Class ExpressionEngine

    ''' <summary>
    ''' Index is the next token to read. Depth counts open brackets, so a ')' can end a
    ''' sub-expression only inside one.
    ''' </summary>
    Private Index As Integer
    Private Depth As Integer

    Private ReadOnly Tokens As List(Of String)
    Private ReadOnly TagRefs As New TagSet
    Private ReadOnly FunctionRefs As New TagSet
    Private ReadOnly Validate As Boolean

    Private Shared ReadOnly Functions As New FunctionMap
    Private Shared ReadOnly BinaryOperators As New BinaryOperatorMap
    Private Shared ReadOnly UnaryOperators As New UnaryOperatorMap


    Private Sub New(text As String, validate As Boolean)

      Me.Validate = validate
      Me.Tokens = New ExpressionTokenizer(text)

    End Sub

    ''' <summary>
    ''' Each call uses a new engine because the parse position lives in instance fields. Malformed
    ''' text throws SyntaxException.
    ''' </summary>
    Public Shared Function Compile(
        text As String, Optional validate As Boolean = False) As Expression

      Dim eng As New ExpressionEngine(text, validate)
      Dim node As ExpressionNode = eng.Parse()
      Return New Expression(node, eng.TagRefs, eng.FunctionRefs)

    End Function

    Public Shared Function IsKeyword(name As String) As Boolean

      Return BinaryOperators.ContainsKey(name) OrElse UnaryOperators.ContainsKey(name)

    End Function

    ''' <summary>
    ''' Empty text, or a trailing operator with nothing after it, ends here with "Incomplete
    ''' expression."
    ''' </summary>
    Private Function Parse() As ExpressionNode

      If Index >= Tokens.Count Then
        Throw New SyntaxException("Incomplete expression.")
      End If

      Dim lhs As ExpressionNode = ParseSub()

      ' When we have reached the end of the expression, return the left 
      ' hand side...

      If Index >= Tokens.Count Then
        Return lhs
      End If

      Dim op As String = Tokens(Index)

      ' When the current character is a closing parenthesis, we are
      ' either finished with a sub expression (if depth > 0) or there
      ' is a syntax error (if depth = 0)...

      If op.Equals(")") Then

        If Depth > 0 Then

          ' The ')' is left unconsumed so ParseSub can check and consume it.
          Return lhs

        Else

          Throw New SyntaxException("Unexpected: ')'")

        End If

      End If

      ' ...when we have neither reached the end nor found a closing 
      ' parenthesis, we should have found a binary operator...

      Dim bop As BinaryOperatorFactory = Nothing

      If Not BinaryOperators.TryGetValue(op, bop) Then
        Throw New SyntaxException("Expected operator: '{0}'", op)
      End If

      ' The operator is consumed before the right side is parsed.
      Index += 1

      ' Create the binary operation from the left hand side, and right hand
      ' side, that has been parsed...

      Dim rhs As ExpressionNode = Parse()

      Return bop.Create(lhs, rhs)

    End Function

    Private Function ParseSub() As ExpressionNode

      If Index >= Tokens.Count Then
        Throw New SyntaxException("Incomplete expression.")
      End If

      Dim token As String = Tokens(Index)


      ' When open parenthesis found, the content should be a recursive call 
      ' to parse.

      If token.Equals("(") Then

        Depth += 1 : Index += 1

        Dim node As ExpressionNode = Parse()

        ' Ensure closing parenthesis...

        If Index >= Tokens.Count Then
          Throw New SyntaxException("Expected: ')'")
        End If

        If Tokens(Index).Equals(")") Then
          Depth -= 1
        Else
          Throw New SyntaxException("Expected ')', found: '{0}'.", Tokens(Index))
        End If

        Index += 1

        Return node

      End If

      ' Syntax error to have a close parenthesis here...

      If token.Equals(")") Then
        Throw New SyntaxException("Unexpected: ')', depth={0}", Depth)
      End If

      ' Syntax error to have a binary operator here...

      If BinaryOperators.ContainsKey(token) Then
        Throw New SyntaxException("Unexpected operator: '{0}'", token)
      End If


      ' Check for keywords indicating a unary operation...

      Dim uop As UnaryOperatorFactory = Nothing

      If UnaryOperators.TryGetValue(token, uop) Then

        Index += 1

        ' not takes one operand only: "not a and b" parses as (not a) and b.
        Return uop.Create(ParseSub())

      Else

        Index += 1

        ' A token containing '(' is treated as a function call, e.g. name(param).
        If token.Contains("(") Then

          Return ParseFunction(token)

        Else

          ' Any other token is a tag name and is recorded in TagReferences.
          TagRefs.Add(token)

          Return New TagNode(token)

        End If

      End If

    End Function

    Private Function ParseFunction(token As String) As ExpressionNode

      Dim idxParen As Integer = token.IndexOf("("c)

      Dim name As String
      Dim param As String

      If idxParen < 0 Then
        name = token : param = Nothing
      Else
        name = token.Substring(0, idxParen)
        ' Drops the final character as the closing bracket: for "f(ab)", idxParen=1 and the length
        ' is 5, so param = Substring(2, 2) = "ab".
        param = token.Substring(idxParen + 1, token.Length - idxParen - 2)
      End If

      If String.IsNullOrWhiteSpace(name) Then
        Throw New SyntaxException("Expected function name: {0}", token)
      End If

      ' A null parameter skips this block, as does one of length 0 or 1. Example: "a""b" in quotes
      ' becomes a"b.
      If param?.Length > 1 Then

        If param.Chars(0) = """"c AndAlso _
            param.Chars(param.Length - 1) = """"c Then

          ' Strip outer quotes from paramter value...

          param = param.Substring(1, param.Length - 2)

        End If

        ' Replace double quotes ("") with single quotes (")...

        param = param.Replace("""""", """")

      End If

      Dim fac As FunctionFactory = Nothing

      ' Names match case-insensitively. The name is recorded only after the factory has returned a
      ' node.
      If Functions.TryGetValue(name, fac) Then

        Dim fn As FunctionNode = fac.Create(name, param, Validate)
        FunctionRefs.Add(name)
        Return fn

      Else

        Throw New SyntaxException("Unknown function: {0}", name)

      End If

    End Function

  End Class


End Namespace
