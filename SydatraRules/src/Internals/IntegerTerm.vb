Namespace Internals

''' <summary>
''' An expression that has an Integer value
''' </summary>
Public MustInherit Class IntegerTerm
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
  ''' Subclasses supply the raw value here. Callers go through GetInteger, which wraps failures.
  ''' </summary>
  Protected MustOverride Function GetIntegerValue(ctx As Context) As Integer?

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

    ' Both terms are compared as Decimal, which holds every Int32 and Int64 value exactly and keeps
    ' any fraction of the other term.
    Dim thisV = Me.GetDecimal(ctx)
    If Not thisV.HasValue Then Return Nothing

    Dim thatV = that.GetDecimal(ctx)
    If Not thatV.HasValue Then Return Nothing

    Return thisV.Value.CompareTo(thatV.Value)
  End Function

  ''' <summary>
  ''' The common DataType that represents the value 
  ''' (which may have something different than the expression type)
  ''' </summary>
  Public Function GetDataType(ctx As Context) As DataType Implements Term.GetDataType
    Return DataType.Integer
  End Function

  ''' <summary>
  ''' Returns the current value of the expression as a Boolean
  ''' </summary>
  Public Function GetBoolean(ctx As Context) As Boolean? Implements Term.GetBoolean
    Dim i = GetInteger(ctx)
    If i Is Nothing Then Return Nothing
    ' Any nonzero value is True, so -1 is True.
    Return i.Value <> 0
  End Function

  ''' <summary>
  ''' Returns the current DateTime value of the expression
  ''' </summary>
  Public Function GetDate(ctx As Context) As Date? Implements Term.GetDate
    ' An Integer never converts to a date, unlike LongTerm, which reads its value as ticks.
    Throw New RuleException(Me.Node, My.Resources.ERR_CONVERT_INT32_TO_DATE, Me.Keyword)
  End Function

  ''' <summary>
  ''' Returns the current value of the expression as a Decimal
  ''' </summary>
  Public Function GetDecimal(ctx As Context) As Decimal? Implements Term.GetDecimal
    Dim i = GetInteger(ctx)
    If i Is Nothing Then Return Nothing
    ' Widening to Decimal is exact for every Int32.
    Return i.Value
  End Function

  ''' <summary>
  ''' Returns the current value of the expression as an Integer
  ''' </summary>
  Public Function GetInteger(ctx As Context) As Integer? Implements Term.GetInteger
    ' A RuleException passes through unchanged. Any other exception is wrapped with this node and
    ' keyword.
    Try
      Return GetIntegerValue(ctx)
    Catch ex As RuleException
      Throw
    Catch ex As Exception
      Throw New RuleException(Me.Node, ex, "{0}: {1}", Me.Keyword, ex.Message)
    End Try
  End Function

  ''' <summary>
  ''' Returns the current value of the expression as a Long Integer
  ''' </summary>
  Public Function GetLong(ctx As Context) As Long? Implements Term.GetLong
    Dim d = GetInteger(ctx)
    If d Is Nothing Then Return Nothing
    Return d.Value
  End Function

  ''' <summary>
  ''' Returns the current value of the expression as a String
  ''' </summary>
  Public Function GetString(ctx As Context) As String Implements Term.GetString
    Dim i = GetInteger(ctx)
    If i Is Nothing Then Return Nothing
    Return CStr(i.Value)
  End Function

  ''' <summary>
  ''' Return the raw value
  ''' </summary>
  Public Function GetValue(ctx As Context) As Object Implements Term.GetValue
    Dim i = GetInteger(ctx)
    If i Is Nothing Then Return Nothing
    Return i.Value
  End Function

  ''' <summary>
  ''' Returns True if the expression has a value
  ''' </summary>
  Public Function HasValue(ctx As Context) As Boolean Implements Term.HasValue
    Return GetInteger(ctx).HasValue
  End Function

#End Region

End Class

End Namespace
