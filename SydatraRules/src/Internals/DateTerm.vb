Namespace Internals

''' <summary>
''' An expression that has a DateTime? value
''' </summary>
Public MustInherit Class DateTerm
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
  ''' Subclasses supply the raw value here. Callers go through GetDate, which wraps any failure in a
  ''' RuleException.
  ''' </summary>
  Protected MustOverride Function GetDateValue(ctx As Context) As Date?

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

    ' If either side has no value, the result is Nothing rather than an ordering. The other term
    ' is read through its own GetDate, so a LongTerm is taken as ticks, a StringTerm is parsed,
    ' and an IntegerTerm throws.
    Dim thisV = Me.GetDate(ctx)
    If Not thisV.HasValue Then Return Nothing

    Dim thatV = that.GetDate(ctx)
    If Not thatV.HasValue Then Return Nothing

    Return thisV.Value.CompareTo(thatV.Value)
  End Function

  ''' <summary>
  ''' The common DataType that represents the value 
  ''' (which may have something different than the expression type)
  ''' </summary>
  Public Function GetDataType(ctx As Context) As DataType Implements Term.GetDataType
    Return DataType.Date
  End Function

  ''' <summary>
  ''' Returns the current value of the expression as a Boolean
  ''' </summary>
  Public Function GetBoolean(ctx As Context) As Boolean? Implements Term.GetBoolean
    Throw New RuleException(Me.Node, My.Resources.ERR_CONVERT_DATE_TO_BOOL, Me.Keyword)
  End Function

  ''' <summary>
  ''' Returns the current DateTime value of the expression
  ''' </summary>
  Public Function GetDate(ctx As Context) As Date? Implements Term.GetDate
    ' A RuleException passes through unchanged and keeps the node it was raised for. Any other
    ' exception is wrapped with this node, and its message becomes "keyword: message".
    Try
      Return GetDateValue(ctx)
    Catch ex As RuleException
      Throw
    Catch ex As Exception
      Throw New RuleException(Me.Node, ex, "{0}: {1}", Me.Keyword, ex.Message)
    End Try
  End Function

  ''' <summary>
  ''' Returns the current value of the expression as a Decimal
  ''' </summary>
  Public Function GetDecimal(ctx As Context) As Decimal? Implements Term.GetDecimal
    Dim d = GetDate(ctx)
    If d Is Nothing Then Return Nothing
    ' Ticks count 100-nanosecond intervals from Date.MinValue, so one day after the minimum is
    ' 864000000000.
    Return d.Value.Ticks
  End Function

  ''' <summary>
  ''' Returns the current value of the expression as an Integer
  ''' </summary>
  Public Function GetInteger(ctx As Context) As Integer? Implements Term.GetInteger
    Throw New RuleException(Me.Node, My.Resources.ERR_CONVERT_DATE_TO_INT32, Me.Keyword)
  End Function

  ''' <summary>
  ''' Returns the current value of the expression as a Long Integer
  ''' </summary>
  Public Function GetLong(ctx As Context) As Long? Implements Term.GetLong
    Dim d = GetDate(ctx)
    If d Is Nothing Then Return Nothing
    Return d.Value.Ticks
  End Function

  ''' <summary>
  ''' Returns the current value of the expression as a String
  ''' </summary>
  Public Function GetString(ctx As Context) As String Implements Term.GetString
    Dim d = GetDate(ctx)
    If d Is Nothing Then Return Nothing
    ' The text follows the current culture, so reading it back under another culture may fail or
    ' give another date.
    Return CStr(d.Value)
  End Function

  ''' <summary>
  ''' Return the raw value
  ''' </summary>
  Public Function GetValue(ctx As Context) As Object Implements Term.GetValue
    Dim d = GetDate(ctx)
    If d Is Nothing Then Return Nothing
    Return d.Value
  End Function

  ''' <summary>
  ''' Returns True if the expression has a value
  ''' </summary>
  Public Function HasValue(ctx As Context) As Boolean Implements Term.HasValue
    ' This evaluates the term fully, so any evaluation error propagates instead of yielding False.
    Return GetDate(ctx).HasValue
  End Function

#End Region

End Class

End Namespace
