Namespace Internals

''' <summary>
''' An expression that has a String value
''' </summary>
Public MustInherit Class StringTerm
  Implements Term

#Region "Properties"

  ''' <summary>
  ''' The underlying TREE tree node
  ''' </summary>
  Public ReadOnly Property Node As TreeNode Implements Term.Node

  ''' <summary>
  ''' The name of the expression element
  ''' </summary>
  Public ReadOnly Property Keyword As String Implements Term.Keyword
    Get
      Return Node.Keyword
    End Get
  End Property

#End Region

#Region "Constructors"

  Protected Sub New(node As TreeNode)
    Me._Node = node
  End Sub

#End Region

#Region "Protected"

  ''' <summary>
  ''' Subclasses supply the raw value here. Nothing means the term has no value.
  ''' </summary>
  Protected MustOverride Function GetStringValue(ctx As Context) As String

#End Region

#Region "Term Implementation"

  ''' <summary>
  ''' Assign a value to another term
  ''' </summary>
  Public Overridable Sub AssignTo(ctx As Context, that As Term) Implements Term.AssignTo
    Throw New RuleException(Me.Node, My.Resources.ERR_TERM_NOT_ASSIGNABLE, Me.Keyword)
  End Sub

  ''' <summary>
  ''' Compare one term to another, and return -1 if this term is smaller than that, 
  ''' zero if they are equal, and +1 if this term is bigger than that
  ''' </summary>
  Public Overridable Function CompareTo(ctx As Context, that As Internals.Term,
                                        ignoreCase As Boolean) As Integer? Implements Term.CompareTo

    ' The other term is read as text, so numbers compare as strings: "10" sorts before "9".
    Dim thisV = Me.GetString(ctx)
    If thisV Is Nothing Then Return Nothing

    Dim thatV = that.GetString(ctx)
    If thatV Is Nothing Then Return Nothing

    If ignoreCase Then
      ' With ignoreCase, ordering is ordinal after case folding. Without it, Equals is ordinal but
      ' Compare follows the current culture. Compare may return any negative or positive number,
      ' so callers should test only the sign.
      If String.Equals(thisV, thatV, StringComparison.OrdinalIgnoreCase) Then Return 0
      Return String.Compare(thisV, thatV, StringComparison.OrdinalIgnoreCase)
    Else
      If String.Equals(thisV, thatV) Then Return 0
      Return String.Compare(thisV, thatV)
    End If
  End Function

  ''' <summary>
  ''' The common DataType that represents the value 
  ''' (which may have something different than the expression type)
  ''' </summary>
  Public Function GetDataType(ctx As Context) As DataType Implements Term.GetDataType
    Return DataType.String
  End Function

  ''' <summary>
  ''' Returns the current value of the expression as a Boolean
  ''' </summary>
  Public Function GetBoolean(ctx As Context) As Boolean? Implements Term.GetBoolean
    Dim s = GetString(ctx)
    If s Is Nothing Then Return Nothing
    Dim b As Boolean
    ' Boolean.TryParse accepts only "True" or "False" in any case, with surrounding whitespace.
    ' Text such as "1" or "yes" throws.
    If Boolean.TryParse(s, b) Then Return b
    Throw New RuleException(Me.Node, My.Resources.ERR_CONVERT_STRING_TO_BOOL, s)
  End Function

  ''' <summary>
  ''' Returns the current DateTime value of the expression
  ''' </summary>
  Public Function GetDate(ctx As Context) As Date? Implements Term.GetDate
    Dim s = GetString(ctx)
    If s Is Nothing Then Return Nothing
    Dim d As Date
    ' Parsing uses the current culture, so the same text can give different dates or fail on
    ' another machine.
    If Date.TryParse(s, d) Then Return d
    Throw New RuleException(Me.Node, My.Resources.ERR_CONVERT_STRING_TO_DATE, s)
  End Function

  ''' <summary>
  ''' Returns the current value of the expression as a Decimal
  ''' </summary>
  Public Function GetDecimal(ctx As Context) As Decimal? Implements Term.GetDecimal
    Dim s = GetString(ctx)
    If s Is Nothing Then Return Nothing
    Dim d As Decimal
    ' Parsing uses the current culture's decimal and group separators.
    If Decimal.TryParse(s, d) Then Return d
    Throw New RuleException(Me.Node, My.Resources.ERR_CONVERT_STRING_TO_DECIMAL, s)
  End Function

  ''' <summary>
  ''' Returns the current value of the expression as an Integer
  ''' </summary>
  Public Function GetInteger(ctx As Context) As Integer? Implements Term.GetInteger
    Dim s = GetString(ctx)
    Dim i As Integer
    ' Nothing is checked before parsing, so a missing value stays Nothing instead of throwing.
    If s Is Nothing Then Return Nothing
    If s.TryParse(i) Then Return i
    Throw New RuleException(Me.Node, My.Resources.ERR_CONVERT_STRING_TO_INT32, s)
  End Function

  ''' <summary>
  ''' Returns the current value of the expression as a Long Integer
  ''' </summary>
  Public Function GetLong(ctx As Context) As Long? Implements Term.GetLong
    Dim s = GetString(ctx)
    Dim i As Long
    ' Nothing is checked before parsing, so a missing value stays Nothing instead of throwing.
    If s Is Nothing Then Return Nothing
    If s.TryParse(i) Then Return i
    Throw New RuleException(Me.Node, My.Resources.ERR_CONVERT_STRING_TO_INT64, s)
  End Function

  ''' <summary>
  ''' Returns the current value of the expression as a String
  ''' </summary>
  Public Function GetString(ctx As Context) As String Implements Term.GetString
    ' A RuleException passes through unchanged. Any other exception is wrapped with this node and
    ' keyword.
    Try
      Return GetStringValue(ctx)
    Catch ex As RuleException
      Throw
    Catch ex As Exception
      Throw New RuleException(Me.Node, ex, "{0}: {1}", Me.Keyword, ex.Message)
    End Try
  End Function

  ''' <summary>
  ''' Return the raw value
  ''' </summary>
  Public Function GetValue(ctx As Context) As Object Implements Term.GetValue
    Return GetString(ctx)
  End Function

  ''' <summary>
  ''' Returns True if the expression has a value
  ''' </summary>
  Public Function HasValue(ctx As Context) As Boolean Implements Term.HasValue
    ' Only Nothing counts as no value. An empty string is a value.
    Return GetString(ctx) IsNot Nothing
  End Function

#End Region

End Class

End Namespace
