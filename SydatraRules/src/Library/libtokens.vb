' Defines rule terms, each paired with a nested Factory that registers a keyword (some with
' aliases) and builds the term from a parsed TreeNode. Each term also has an override that
' computes a typed value for a Context. The JSON terms look a token up through a JTokenRef on
' every read and write, and a write replaces that token in place. The math terms pull Decimal or
' Long values from their sub-terms and return null when an input is null. The aggregate terms can
' instead skip or substitute nulls, depending on the node's null setting. Most transcendental
' functions round-trip through Double, so their results carry Double precision and range rather
' than Decimal's.
Imports Sydatra.Rules.Internals
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Namespace Library

  ''' <summary>
  ''' Reads and writes a JSON token as a 64-bit integer, so a rule can both evaluate it and assign
  ''' to it.
  ''' </summary>
  Friend NotInheritable Class LongToken : Inherits LongTerm

#Region " Factory "

    Friend NotInheritable Class Factory : Inherits TermFactory

      Friend Sub New()
        ' Registered as json-long with string terms id and path; the other JSON factories below
        ' repeat this setup with their own keyword.
        MyBase.New("json-long", 0, 2)
        RegisterStringTerm("id")
        RegisterStringTerm("path")
        OnlyLocalTerms = True
      End Sub

      ''' <summary>
      ''' Builds a new term for each parsed node; the factory keeps no per-node state.
      ''' </summary>
      Public Overrides Function Create(ByVal node As TreeNode) As Term
        Return New LongToken(node)
      End Function

    End Class

#End Region

    ''' <summary>
    ''' SelectToken is called on every read and write instead of keeping a token, so each call sees
    ''' the document as it stands in that context.
    ''' </summary>
    Private ReadOnly Ref As JTokenRef

#Region " Constructors "

    ''' <summary>
    ''' Private, so instances come only from Factory.Create.
    ''' </summary>
    Private Sub New(ByVal node As TreeNode)
      MyBase.New(node)
      Ref = New JTokenRef(node, True)
    End Sub

#End Region

    Public Overrides Sub AssignTo(ByVal ctx As Context, ByVal that As Term)
      Dim token = Ref.SelectToken(ctx)
      ' A path that resolves to nothing makes the assignment a silent no-op; no token is created.
      If token Is Nothing Then Return
      ' A null Long from the source term writes JSON null rather than keeping the old value.
      Dim result = that.GetLong(ctx)
      If result IsNot Nothing Then
        token.Replace(result.Value) '//Must not pass nullable value to JToken.
      Else
        token.Replace(Nothing)
      End If
    End Sub

    Protected Overrides Function GetLongValue(ByVal ctx As Context) As Long?
      Dim t = Ref.SelectToken(ctx)
      ' A missing token and an explicit JSON null both read as null, so callers cannot tell them
      ' apart.
      If t Is Nothing OrElse t.Type = JTokenType.Null Then Return Nothing
      Try
        ' CLng goes through JToken's explicit conversion, so a numeric string such as "42"
        ' converts as well; text such as "4x" fails and is rethrown below.
        Return CLng(t)
      Catch ex As Exception
        ' Wraps any conversion failure so the error carries this term's node and the offending
        ' token as the message argument.
        Throw New RuleException(Node, ex,
               My.Resources.ERR_CONVERT_STRING_TO_INT64,
               New Object() {t})
      End Try
    End Function

  End Class

  '---------------------------------------------------------------------------

  Friend NotInheritable Class StringToken : Inherits StringTerm

#Region " Factory "

    Friend NotInheritable Class Factory : Inherits TermFactory

      Friend Sub New()
        MyBase.New("json-string", 0, 2)
        RegisterStringTerm("id")
        RegisterStringTerm("path")
        OnlyLocalTerms = True
      End Sub

      Public Overrides Function Create(ByVal node As TreeNode) _
              As Term
        Return New StringToken(node)
      End Function

    End Class

#End Region

    Private ReadOnly Ref As JTokenRef

#Region " Constructors "

    Private Sub New(ByVal node As TreeNode)
      MyBase.New(node)
      Ref = New JTokenRef(node, True)
    End Sub

#End Region

    ''' <summary>
    ''' The source value is stored as a JSON string even if it looks like a number or JSON text;
    ''' ObjectToken parses it instead.
    ''' </summary>
    Public Overrides Sub AssignTo(ByVal ctx As Context, ByVal that As Term)
      Dim token = Ref.SelectToken(ctx)
      If token Is Nothing Then Return
      token.Replace(that.GetString(ctx)) '//Replaces with NullType if null.
    End Sub

    Protected Overrides Function GetStringValue(ByVal ctx As Context) As String
      Dim t = Ref.SelectToken(ctx)
      If t Is Nothing OrElse t.Type = JTokenType.Null Then Return Nothing
      ' CStr uses JToken's string conversion, so a number token 42 reads as "42". Object and array
      ' tokens cannot convert, and that exception is not wrapped the way the numeric terms wrap
      ' theirs.
      Return CStr(t)
    End Function

  End Class

  '---------------------------------------------------------------------------

  Friend NotInheritable Class IntegerToken : Inherits IntegerTerm

#Region " Factory "

    Friend NotInheritable Class Factory : Inherits TermFactory

      Friend Sub New()
        MyBase.New("json-int", 0, 2)
        RegisterStringTerm("id")
        RegisterStringTerm("path")
        OnlyLocalTerms = True
      End Sub

      Public Overrides Function Create(ByVal node As TreeNode) As Term
        Return New IntegerToken(node)
      End Function

    End Class

#End Region

    Private ReadOnly Ref As JTokenRef

#Region " Constructors "

    Private Sub New(ByVal node As TreeNode)
      MyBase.New(node)
      Ref = New JTokenRef(node, True)
    End Sub

#End Region

    Public Overrides Sub AssignTo(ByVal ctx As Context, ByVal that As Term)
      Dim token = Ref.SelectToken(ctx)
      If token Is Nothing Then Return
      ' Same null handling as LongToken, but the source is read as a 32-bit integer.
      Dim value = that.GetInteger(ctx)
      If value IsNot Nothing Then
        token.Replace(value.Value) '//Must not pass nullable value to JToken.
      Else
        token.Replace(Nothing)
      End If
    End Sub

    Protected Overrides Function GetIntegerValue(ByVal ctx As Context) As Integer?
      Dim t = Ref.SelectToken(ctx)
      If t Is Nothing OrElse t.Type = JTokenType.Null Then Return Nothing
      Try
        ' Fails both for non-numeric text and for values outside the Int32 range, such as
        ' 3000000000; both cases are wrapped below with the Int32 message.
        Return CInt(t)
      Catch ex As Exception
        Throw New RuleException(Node, ex,
               My.Resources.ERR_CONVERT_STRING_TO_INT32,
               New Object() {t})
      End Try
    End Function

  End Class

  '---------------------------------------------------------------------------

  Friend NotInheritable Class ObjectToken : Inherits StringTerm

#Region " Factory "

    Friend NotInheritable Class Factory : Inherits TermFactory

      Friend Sub New()
        ' Registered as json with alias json-object. Unlike the scalar tokens, it passes False to
        ' JTokenRef and also reads a format attribute.
        MyBase.New("json", {"json-object"}, 0, 2)
        RegisterStringTerm("id")
        RegisterStringTerm("path")
        OnlyLocalTerms = True
      End Sub

      Public Overrides Function Create(ByVal node As TreeNode) As Term
        Return New ObjectToken(node)
      End Function

    End Class

#End Region

    Private ReadOnly Ref As JTokenRef
    ''' <summary>
    ''' Chosen once from the format attribute, which defaults to True. True gives indented
    ''' multi-line JSON; False gives compact single-line JSON.
    ''' </summary>
    Private ReadOnly Formatted As Boolean

#Region " Constructors "

    Private Sub New(ByVal node As TreeNode)
      MyBase.New(node)
      Ref = New JTokenRef(node, False)
      Formatted = node.GetBoolean("format", True)
    End Sub

#End Region

    Public Overrides Sub AssignTo(ByVal ctx As Context, ByVal that As Term)
      Dim token = Ref.SelectToken(ctx)
      If token Is Nothing Then Return
      Dim s = that.GetString(ctx)
      If s IsNot Nothing Then
        ' The string is parsed as JSON, so "[1,2]" becomes an array token, not text. Malformed
        ' JSON throws from JToken.Parse before anything is replaced.
        token.Replace(JToken.Parse(s))
      Else
        token.Replace(Nothing)
      End If
    End Sub

    Protected Overrides Function GetStringValue(ByVal ctx As Context) As String
      Dim t = Ref.SelectToken(ctx)
      If t Is Nothing OrElse t.Type = JTokenType.Null Then Return Nothing
      ' For example, the object {"a":1} reads back as {"a":1} on one line when Formatted is False,
      ' and spread over indented lines when True.
      If Formatted Then Return t.ToString() Else Return t.ToString(Formatting.None)
    End Function

  End Class

  '---------------------------------------------------------------------------------------------------------------------

  Friend NotInheritable Class ListIndexOf : Inherits IntegerTerm

#Region " Factory "

    Friend NotInheritable Class Factory : Inherits TermFactory

      Friend Sub New()
        MyBase.New("list-index-of", 1, 2)
        RegisterStringTerm("id", 0, 0)
      End Sub

      Public Overrides Function Create(ByVal node As TreeNode) As Term
        Return New ListIndexOf(node)
      End Function

    End Class

#End Region

    ''' <summary>
    ''' Exactly one of ID and IDTerm is set: IDTerm when an id term is present, otherwise ID taken
    ''' from the node.
    ''' </summary>
    Private ReadOnly ID As String
    Private ReadOnly IDTerm As Term
    Private ReadOnly ItemTerm As Term
    Private ReadOnly Last As Boolean

#Region " Constructor "

    Private Sub New(ByVal node As TreeNode)
      MyBase.New(node)
      ' index is the position of the item term in SubTerms. It is 0 without an id term and 1 when
      ' the id term takes position 0.
      Dim index As Integer = 0
      IDTerm = node.GetTerm("id", False)
      If IDTerm Is Nothing Then
        ID = node.GetID 'If ID attribute not available then get node ID.
      Else
        '===== Increment next sub term index. =====
        index += 1
      End If
      ' Too few sub-terms for the chosen layout fails at construction rather than at evaluation.
      If node.SubTerms.Count > index Then
        ItemTerm = node.SubTerms(index)
      Else
        Throw New RuleException(node,
               "({0}) must contain 2 sub-terms.",
               node.Keyword)
      End If
      ' Handed through to IndexOf unchanged; defaults to False.
      Last = node.GetBoolean("last", False)
    End Sub

#End Region

#Region " Public Methods "

    Protected Overrides Function GetIntegerValue(ByVal ctx As Context) As Integer?
      ' The list is fetched through the context on each evaluation, so the result reflects the
      ' list's current contents.
      Dim list = ctx.Lists.GetList(Node, ID, IDTerm)
      ' The item term is passed unevaluated together with ctx, leaving its evaluation and the
      ' comparison to the list.
      Return list.IndexOf(ctx, ItemTerm, Last)
    End Function

#End Region

  End Class

  '---------------------------------------------------------------------------------------------------------------------

  Friend NotInheritable Class Abs : Inherits DecimalTerm

#Region " Factory "

    Friend NotInheritable Class Factory : Inherits TermFactory

      Friend Sub New()
        MyBase.New("abs", 1, 1)
      End Sub

      Public Overrides Function Create(ByVal node As TreeNode) As Term
        Return New Abs(node)
      End Function

    End Class

#End Region

#Region " Constructors "

    Private Sub New(ByVal node As TreeNode)
      MyBase.New(node)
    End Sub

#End Region

    Protected Overrides Function GetDecimalValue(ByVal ctx As Context) As Decimal?
      ' Stays in Decimal, so unlike the Double-based terms below nothing is lost to conversion;
      ' for example, -2.50 gives 2.50.
      Dim x = Node.SubTerms(0).GetDecimal(ctx)
      If x Is Nothing Then Return Nothing
      Return Math.Abs(x.Value)
    End Function

  End Class

  '---------------------------------------------------------------------------

  Friend NotInheritable Class Add : Inherits DecimalTerm

#Region " Factory "

    Friend NotInheritable Class Factory : Inherits TermFactory

      Friend Sub New()
        MyBase.New("add", {"sum"}, 1, Integer.MaxValue)
      End Sub

      Public Overrides Function Create(ByVal node As TreeNode) As Term
        Return New Add(node)
      End Function

    End Class

#End Region

    ''' <summary>
    ''' Set only when the node has a null value and does not ask to skip nulls; a null input then
    ''' counts as this value.
    ''' </summary>
    Private ReadOnly NullValue As Decimal?
    Private ReadOnly SkipNulls As Boolean

#Region " Constructor "

    Friend Sub New(ByVal node As TreeNode)
      MyBase.New(node)
      ' With no null setting, neither field is set, and any null input makes the whole sum null.
      If node.HasNullValue Then
        If node.SkipNulls Then
          SkipNulls = True
        Else
          NullValue = node.GetNullValue
        End If
      End If
    End Sub

#End Region

    Protected Overrides Function GetDecimalValue(ByVal ctx As Context) As Decimal?
      ' Starting from null rather than 0 means a sum over no values, or over inputs that were all
      ' skipped, returns null instead of 0.
      Dim sum As Decimal? = Nothing
      ' For example, inputs 3, null, 4 give null with no null setting, 7 when skipping, and 8 with
      ' a null value of 1.
      For Each t In Node.IterateTerms(ctx, 0)
        Dim d = t.GetDecimal(ctx)
        If d Is Nothing Then
          If NullValue IsNot Nothing Then
            d = NullValue
          ElseIf SkipNulls Then
            Continue For
          Else
            ' Returns at the first unhandled null, so later sub-terms are never evaluated.
            Return Nothing
          End If
        End If
        If sum IsNot Nothing Then
          sum += d.Value
        Else
          sum = d.Value
        End If
      Next t
      Return sum
    End Function

  End Class

  '---------------------------------------------------------------------------

  Friend NotInheritable Class LCM : Inherits LongTerm

#Region " Factory "

    Friend NotInheritable Class Factory : Inherits TermFactory

      Friend Sub New()
        MyBase.New("lcm", 2, Integer.MaxValue)
      End Sub

      Public Overrides Function Create(ByVal node As TreeNode) As Term
        Return New LCM(node)
      End Function

    End Class

#End Region

    Private ReadOnly NullValue As Long?
    Private ReadOnly SkipNulls As Boolean

#Region " Constructors "

    Friend Sub New(ByVal node As TreeNode)
      MyBase.New(node)
      If node.HasNullValue Then
        If node.SkipNulls Then
          SkipNulls = True
        Else
          ' The substitute is read from the null attribute as a Long, matching the Long inputs.
          NullValue = node.GetLong("null", Nothing)
        End If
      End If
    End Sub

#End Region

#Region " Private Methods "

    Protected Overrides Function GetLongValue(ByVal ctx As Context) As Long?
      Dim list As New List(Of Long)
      For Each t In Node.IterateTerms(ctx, 0)
        Dim x = t.GetLong(ctx)
        If x Is Nothing Then
          If NullValue IsNot Nothing Then
            x = NullValue
          ElseIf SkipNulls Then
            Continue For
          Else
            Return Nothing
          End If
        End If
        list.Add(x.Value)
      Next t
      ' Skipping can leave fewer than two values, such as inputs 6 and null with nulls skipped.
      ' The result is then null rather than the lone value.
      If list.Count < 2 Then Return Nothing
      ' Aggregate folds from left to right. For 4, 6, 10 it computes lcm(4,6) = 12, then
      ' lcm(12,10) = 60.
      Return list.Aggregate(AddressOf LeastCommonMultiple)
    End Function

    Private Shared Function LeastCommonMultiple(ByVal a As Long, ByVal b As Long) As Long
      ' Divides the absolute product by the common factor, for example |4*6| \ 2 = 12. The integer
      ' division is exact because the factor divides the product.
      Return Math.Abs(a * b) \ GCF(a, b)
    End Function

    Private Shared Function GCF(ByVal a As Long, ByVal b As Long) As Long
      ' Euclid's algorithm: GCF(4,6) recurses through (6,4), (4,2) and (2,0), then returns 2.
      If (b <> 0) Then
        Return GCF(b, a Mod b)
      Else
        Return a
      End If
    End Function

#End Region

  End Class

  '---------------------------------------------------------------------------

  Friend NotInheritable Class GCF : Inherits LongTerm

#Region " Factory "

    Friend NotInheritable Class Factory : Inherits TermFactory

      Friend Sub New()
        MyBase.New("gcf", 2, Integer.MaxValue)
      End Sub

      Public Overrides Function Create(ByVal node As TreeNode) As Term
        Return New GCF(node)
      End Function

    End Class

#End Region

    Private ReadOnly NullValue As Long?
    Private ReadOnly SkipNulls As Boolean

#Region " Constructors "

    Friend Sub New(ByVal node As TreeNode)
      MyBase.New(node)
      If node.HasNullValue Then
        If node.SkipNulls Then
          SkipNulls = True
        Else
          NullValue = node.GetLong("null", Nothing)
        End If
      End If
    End Sub

#End Region

#Region " Private Methods "

    Protected Overrides Function GetLongValue(ByVal ctx As Context) As Long?
      Dim list As New List(Of Long)
      For Each t In Node.IterateTerms(ctx, 0)
        Dim x = t.GetLong(ctx)
        If x Is Nothing Then
          If NullValue IsNot Nothing Then
            x = NullValue
          ElseIf SkipNulls Then
            Continue For
          Else
            Return Nothing
          End If
        End If
        list.Add(x.Value)
      Next t
      ' The same two-value minimum as LCM applies after nulls are skipped.
      If list.Count < 2 Then Return Nothing
      ' For 12, 18, 8, GCF(12,18) = 6 by way of (18,12), (12,6) and (6,0); then GCF(6,8) = 2.
      Return list.Aggregate(AddressOf GreatestCommonFactor)
    End Function

    ''' <summary>
    ''' Each recursive step replaces the pair with (b, a Mod b), so the depth grows only
    ''' logarithmically with the inputs.
    ''' </summary>
    Private Shared Function GreatestCommonFactor(ByVal a As Long, ByVal b As Long) As Long
      If (b <> 0) Then
        Return GreatestCommonFactor(b, a Mod b)
      Else
        Return a
      End If
    End Function

#End Region

  End Class

  '---------------------------------------------------------------------------

  Friend NotInheritable Class Sign : Inherits IntegerTerm

#Region " Factory "

    Friend NotInheritable Class Factory : Inherits TermFactory

      Friend Sub New()
        MyBase.New("sign", 1, 1)
      End Sub

      Public Overrides Function Create(ByVal node As TreeNode) As Term
        Return New Sign(node)
      End Function

    End Class

#End Region

#Region " Constructors "

    Private Sub New(ByVal node As TreeNode)
      MyBase.New(node)
    End Sub

#End Region

#Region " Private Methods "

    Protected Overrides Function GetIntegerValue(ByVal ctx As Context) As Integer?
      ' Reads the sub-term as Decimal, so a fraction such as -0.3 still gives -1. The result is
      ' always -1, 0 or 1.
      Dim x = Node.SubTerms(0).GetDecimal(ctx)
      If x Is Nothing Then Return Nothing
      Return Math.Sign(x.Value)
    End Function


#End Region

  End Class

  '---------------------------------------------------------------------------

  Friend NotInheritable Class ArcTangent2 : Inherits DecimalTerm

#Region " Factory "

    Friend NotInheritable Class Factory : Inherits TermFactory

      Friend Sub New()
        MyBase.New("atan2", {"arctan2", "arc-tangent-2"}, 2, 2)
      End Sub

      Public Overrides Function Create(ByVal node As TreeNode) As Term
        Return New ArcTangent2(node)
      End Function

    End Class

#End Region

#Region " Constructor "

    Private Sub New(ByVal node As TreeNode)
      MyBase.New(node)
    End Sub

#End Region

#Region " Private Methods "

    Protected Overrides Function GetDecimalValue(ByVal ctx As Context) As Decimal?
      Dim x = Node.SubTerms(0).GetDecimal(ctx)
      If x Is Nothing Then Return Nothing
      Dim y = Node.SubTerms(1).GetDecimal(ctx)
      If y Is Nothing Then Return Nothing
      ' Math.Atan2 takes y first, so the second sub-term is y and the first is x. For x = 1 and y
      ' = 1 the result is about 0.7854 radians, which is pi/4.
      Return CDec(Math.Atan2(CDbl(y), CDbl(x)))
    End Function

#End Region

  End Class

  '---------------------------------------------------------------------------

  Friend NotInheritable Class Average : Inherits DecimalTerm

#Region " Factory "

    Friend NotInheritable Class Factory : Inherits TermFactory

      Friend Sub New()
        MyBase.New("avg", {"average"}, 1, Integer.MaxValue)
      End Sub

      Public Overrides Function Create(ByVal node As TreeNode) As Term
        Return New Average(node)
      End Function

    End Class

#End Region

    Private ReadOnly NullValue As Decimal?
    Private ReadOnly SkipNulls As Boolean

#Region " Constructor "

    Friend Sub New(ByVal node As TreeNode)
      MyBase.New(node)
      If node.HasNullValue Then
        If node.SkipNulls Then
          SkipNulls = True
        Else
          NullValue = node.GetNullValue
        End If
      End If
    End Sub

#End Region

    Protected Overrides Function GetDecimalValue(ByVal ctx As Context) As Decimal?
      ' j counts only values that entered the sum, substituted ones included, so skipped nulls
      ' shrink the divisor.
      Dim j As Integer = 0
      Dim sum As Decimal? = Nothing
      For Each t In Node.IterateTerms(ctx, 0)
        Dim d = t.GetDecimal(ctx)
        If d Is Nothing Then
          If NullValue IsNot Nothing Then
            d = NullValue
          ElseIf SkipNulls Then
            Continue For
          Else
            Return Nothing
          End If
        End If
        If sum IsNot Nothing Then
          sum += d.Value
        Else
          sum = d.Value
        End If
        j += 1
      Next t
      If sum Is Nothing Then
        Return Nothing
      Else
        ' For example, 2, null, 4 averages to 3 when skipping (6/2) and to 2 with a null value of
        ' 0 (6/3). j cannot be 0 here, because sum is set only alongside j += 1.
        Return sum.Value / CDec(j)
      End If
    End Function

  End Class

  '---------------------------------------------------------------------------

  Friend NotInheritable Class ArcCosine : Inherits DecimalTerm

#Region " Factory "

    Friend NotInheritable Class Factory : Inherits TermFactory

      Friend Sub New()
        MyBase.New("acos", {"arccos", "arc-cosine"}, 1, 1)
      End Sub

      Public Overrides Function Create(ByVal node As TreeNode) As Term
        Return New ArcCosine(node)
      End Function

    End Class

#End Region

#Region " Constructor "

    Private Sub New(ByVal node As TreeNode)
      MyBase.New(node)
    End Sub

#End Region

#Region " Private Methods "

    Protected Overrides Function GetDecimalValue(ByVal ctx As Context) As Decimal?
      Dim x = Node.SubTerms(0).GetDecimal(ctx)
      If x Is Nothing Then Return Nothing
      ' Inputs outside -1 to 1 make Math.Acos return NaN, which CDec cannot convert, so such input
      ' raises an OverflowException instead of returning null.
      Return CDec(Math.Acos(CDbl(x)))
    End Function

#End Region

  End Class

  '---------------------------------------------------------------------------

  Friend NotInheritable Class Exp : Inherits DecimalTerm

#Region " Factory "

    Friend NotInheritable Class Factory : Inherits TermFactory

      Friend Sub New()
        MyBase.New("exp", 1, 1)
      End Sub

      Public Overrides Function Create(ByVal node As TreeNode) As Term
        Return New Exp(node)
      End Function

    End Class

#End Region

#Region " Constructors "

    Private Sub New(ByVal node As TreeNode)
      MyBase.New(node)
    End Sub

#End Region

#Region " Private Methods "

    Protected Overrides Function GetDecimalValue(ByVal ctx As Context) As Decimal?
      Dim x = Node.SubTerms(0).GetDecimal(ctx)
      If x Is Nothing Then Return Nothing
      ' Decimal's range ends near 7.9e28, so inputs above about 66.5 overflow in CDec, while very
      ' negative inputs come back as 0.
      Return CDec(Math.Exp(CDbl(x)))
    End Function

#End Region

  End Class

  '---------------------------------------------------------------------------

  Friend NotInheritable Class LogBase10 : Inherits DecimalTerm

#Region " Factory "

    Friend NotInheritable Class Factory : Inherits TermFactory

      Friend Sub New()
        MyBase.New("log10", 1, 1)
      End Sub

      Public Overrides Function Create(ByVal node As TreeNode) As Term
        Return New LogBase10(node)
      End Function

    End Class

#End Region

#Region " Constructors "

    Private Sub New(ByVal node As TreeNode)
      MyBase.New(node)
    End Sub

#End Region

#Region " Private Methods "

    Protected Overrides Function GetDecimalValue(ByVal ctx As Context) As Decimal?
      Dim x = Node.SubTerms(0).GetDecimal(ctx)
      If x Is Nothing Then Return Nothing
      ' Zero gives negative infinity and negative input gives NaN; CDec can convert neither. For
      ' example, 1000 gives 3.
      Return CDec(Math.Log10(CDbl(x)))
    End Function

#End Region

  End Class

  '---------------------------------------------------------------------------

  Friend NotInheritable Class Logarithm : Inherits DecimalTerm

#Region " Factory "

    Friend NotInheritable Class Factory : Inherits TermFactory

      Friend Sub New()
        MyBase.New("ln", 1, 1)
      End Sub

      Public Overrides Function Create(ByVal node As TreeNode) As Term
        Return New Logarithm(node)
      End Function

    End Class

#End Region

#Region " Constructors "

    Private Sub New(ByVal node As TreeNode)
      MyBase.New(node)
    End Sub

#End Region

#Region " Private Methods "

    Protected Overrides Function GetDecimalValue(ByVal ctx As Context) As Decimal?
      Dim x = Node.SubTerms(0).GetDecimal(ctx)
      If x Is Nothing Then Return Nothing
      ' Natural logarithm, with the same domain limits as log10; for example, ln(1) = 0.
      Return CDec(Math.Log(CDbl(x)))
    End Function

#End Region

  End Class

  '---------------------------------------------------------------------------

  Friend NotInheritable Class LogBaseN : Inherits DecimalTerm

#Region " Factory "

    Friend NotInheritable Class Factory : Inherits TermFactory

      Friend Sub New()
        MyBase.New("logn", 2, 2)
      End Sub

      Public Overrides Function Create(ByVal node As TreeNode) As Term
        Return New LogBaseN(node)
      End Function

    End Class

#End Region

#Region " Constructor "

    Private Sub New(ByVal node As TreeNode)
      MyBase.New(node)
    End Sub

#End Region

#Region " Private Methods "

    Protected Overrides Function GetDecimalValue(ByVal ctx As Context) As Decimal?
      Dim b = Node.SubTerms(0).GetDecimal(ctx)
      If b Is Nothing Then Return Nothing
      Dim x = Node.SubTerms(1).GetDecimal(ctx)
      If x Is Nothing Then Return Nothing
      ' The first sub-term is the base and the second the value, the reverse of Math.Log's
      ' argument order. logn 2 8 gives 3 within Double rounding, and a base of 1 yields NaN, which
      ' CDec rejects.
      Return CDec(Math.Log(CDbl(x), CDbl(b)))
    End Function

#End Region

  End Class

  '---------------------------------------------------------------------------

  Friend NotInheritable Class HyperbolicCosine : Inherits DecimalTerm

#Region " Factory "

    Friend NotInheritable Class Factory : Inherits TermFactory

      Friend Sub New()
        MyBase.New("cosh", {"hyperbolic-cosine"}, 1, 1)
      End Sub

      Public Overrides Function Create(ByVal node As TreeNode) As Term
        Return New HyperbolicCosine(node)
      End Function

    End Class

#End Region

#Region " Constructors "

    Private Sub New(ByVal node As TreeNode)
      MyBase.New(node)
    End Sub

#End Region

#Region " Private Methods "

    Protected Overrides Function GetDecimalValue(ByVal ctx As Context) As Decimal?
      Dim x = Node.SubTerms(0).GetDecimal(ctx)
      If x Is Nothing Then Return Nothing
      ' Cosh grows like e^|x|/2, so inputs beyond about 67 in either direction overflow Decimal in
      ' CDec.
      Return CDec(Math.Cosh(CDbl(x)))
    End Function

#End Region

  End Class

  '---------------------------------------------------------------------------

  Friend NotInheritable Class HyperbolicTangent : Inherits DecimalTerm

#Region " Factory "

    Friend NotInheritable Class Factory : Inherits TermFactory

      Friend Sub New()
        MyBase.New("tanh", {"hyperbolic-tangent"}, 1, 1)
      End Sub

      Public Overrides Function Create(ByVal node As TreeNode) As Term
        Return New HyperbolicTangent(node)
      End Function

    End Class

#End Region

#Region " Constructor "

    Private Sub New(ByVal node As TreeNode)
      MyBase.New(node)
    End Sub

#End Region

#Region " Private Methods "

    Protected Overrides Function GetDecimalValue(ByVal ctx As Context) As Decimal?
      Dim x = Node.SubTerms(0).GetDecimal(ctx)
      If x Is Nothing Then Return Nothing
      ' Tanh always lies between -1 and 1, so any finite input converts back without overflow.
      Return CDec(Math.Tanh(CDbl(x)))
    End Function

#End Region

  End Class

  '---------------------------------------------------------------------------

  Friend NotInheritable Class Euler : Inherits DecimalTerm

#Region " Factory "

    Friend NotInheritable Class Factory : Inherits TermFactory

      Friend Sub New()
        ' Registered as euler with alias e; its value ignores ctx and the node's contents.
        MyBase.New("euler", {"e"}, 0, 0)
      End Sub

      Public Overrides Function Create(ByVal node As TreeNode) As Term
        Return New Euler(node)
      End Function

    End Class

#End Region

#Region " Constructor "

    Private Sub New(ByVal node As TreeNode)
      MyBase.New(node)
    End Sub

#End Region

#Region " Private Methods "

    Protected Overrides Function GetDecimalValue(ByVal ctx As Context) As Decimal?
      ' E carries 29 significant digits, the most Decimal holds. Terms computed through
      ' Double, such as exp(1), match it only to about 15 digits.
      Return E
    End Function

#End Region

  End Class

  '---------------------------------------------------------------------------

  Friend NotInheritable Class PI : Inherits DecimalTerm

#Region " Factory "

    Friend NotInheritable Class Factory : Inherits TermFactory

      Friend Sub New()
        MyBase.New("pi", 0, 0)
      End Sub

      Public Overrides Function Create(ByVal node As TreeNode) As Term
        Return New PI(node)
      End Function

    End Class

#End Region

#Region " Constructor "

    Private Sub New(ByVal node As TreeNode)
      MyBase.New(node)
    End Sub

#End Region

#Region " Private Methods "

    Protected Overrides Function GetDecimalValue(ByVal ctx As Context) As Decimal?
      Return PI
    End Function

#End Region

  End Class

  '---------------------------------------------------------------------------

  Friend NotInheritable Class ArcSine : Inherits DecimalTerm

#Region " Factory "

    Friend NotInheritable Class Factory : Inherits TermFactory

      Friend Sub New()
        MyBase.New("asin", {"arcsin", "arc-sine"}, 1, 1)
      End Sub

      Public Overrides Function Create(ByVal node As TreeNode) As Term
        Return New ArcSine(node)
      End Function

    End Class

#End Region

#Region " Constructor "

    Private Sub New(ByVal node As TreeNode)
      MyBase.New(node)
    End Sub

#End Region

#Region " Private Methods "

    Protected Overrides Function GetDecimalValue(ByVal ctx As Context) As Decimal?
      Dim x = Node.SubTerms(0).GetDecimal(ctx)
      If x Is Nothing Then Return Nothing
      ' As with acos, input outside -1 to 1 yields NaN and fails in CDec; an input of 1 gives
      ' about 1.5708.
      Return CDec(Math.Asin(CDbl(x)))
    End Function

#End Region

  End Class

  '---------------------------------------------------------------------------

  Friend NotInheritable Class ArcTangent : Inherits DecimalTerm

#Region " Factory "

    Friend NotInheritable Class Factory : Inherits TermFactory

      Friend Sub New()
        MyBase.New("atan", {"arctan", "arc-tangent"}, 1, 1)
      End Sub

      Public Overrides Function Create(ByVal node As TreeNode) As Term
        Return New ArcTangent(node)
      End Function

    End Class

#End Region

#Region " Constructor "

    Private Sub New(ByVal node As TreeNode)
      MyBase.New(node)
    End Sub

#End Region

#Region " Private Methods "

    Protected Overrides Function GetDecimalValue(ByVal ctx As Context) As Decimal?
      Dim x = Node.SubTerms(0).GetDecimal(ctx)
      If x Is Nothing Then Return Nothing
      ' Accepts any input and stays between about -1.5708 and 1.5708, so CDec does not overflow.
      ' Unlike atan2, it cannot tell opposite quadrants apart.
      Return CDec(Math.Atan(CDbl(x)))
    End Function

#End Region

  End Class

End Namespace
