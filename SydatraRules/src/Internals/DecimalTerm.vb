Namespace Internals

''' <summary>
''' An expression that has a Decimal? value
''' </summary>
Public MustInherit Class DecimalTerm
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

  Protected MustOverride Function GetDecimalValue(ctx As Context) As Decimal?

  ''' <summary>
  ''' These hold 28 decimal places, about as much as Decimal can store. They are here for
  ''' subclasses.
  ''' </summary>
  Protected Const E As Decimal = 2.7182818284590452353602874714D
  Protected Const PI As Decimal = 3.1415926535897932384626433833D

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

    ' The other term is read through its own GetDecimal, so a date is compared by its ticks and a
    ' string must parse as a decimal.
    Dim thisV = Me.GetDecimal(ctx)
    If Not thisV.HasValue Then Return Nothing

    Dim thatV = that.GetDecimal(ctx)
    If Not thatV.HasValue Then Return Nothing

    ' Decimal comparison ignores scale, so 1.0 and 1.00 compare equal.
    Return thisV.Value.CompareTo(thatV.Value)
  End Function

  ''' <summary>
  ''' The common DataType that represents the value 
  ''' (which may have something different than the expression type)
  ''' </summary>
  Public Function GetDataType(ctx As Context) As DataType Implements Term.GetDataType
    Return DataType.Decimal
  End Function

  ''' <summary>
  ''' Returns the current value of the expression as a Boolean
  ''' </summary>
  Public Function GetBoolean(ctx As Context) As Boolean? Implements Term.GetBoolean
    Dim i = GetDecimal(ctx)
    If i Is Nothing Then Return Nothing
    ' Any nonzero value is True, including 0.1 and -3.
    Return Convert.ToBoolean(i.Value)
  End Function

  ''' <summary>
  ''' Returns the current DateTime value of the expression
  ''' </summary>
  Public Function GetDate(ctx As Context) As Date? Implements Term.GetDate
    ' This goes through GetLong, so the value is rounded first and then read as ticks. The Date
    ' constructor accepts only ticks from 0 to Date.MaxValue.Ticks.
    Dim i = GetLong(ctx)
    If i Is Nothing Then Return Nothing
    Return New Date(i.Value)
  End Function

  ''' <summary>
  ''' Returns the current value of the expression as a Decimal
  ''' </summary>
  Public Function GetDecimal(ctx As Context) As Decimal? Implements Term.GetDecimal
    ' A RuleException passes through unchanged. Any other exception is wrapped with this node and
    ' keyword.
    Try
      Return GetDecimalValue(ctx)
    Catch ex As RuleException
      Throw
    Catch ex As Exception
      Throw New RuleException(Me.Node, ex, "{0}: {1}", Me.Keyword, ex.Message)
    End Try
  End Function

  ''' <summary>
  ''' Returns the current value of the expression as an Integer
  ''' </summary>
  Public Function GetInteger(ctx As Context) As Integer? Implements Term.GetInteger
    Dim d = GetDecimal(ctx)
    If d Is Nothing Then Return Nothing
    Try
      ' Convert.ToInt32 rounds halves to even, so 2.5 gives 2 and 3.5 gives 4. Values outside the
      ' Int32 range overflow and are reported with the value.
      Return Convert.ToInt32(d.Value)
    Catch ex As Exception
      Throw New RuleException(Me.Node, ex, My.Resources.ERR_CONVERT_DECIMAL_TO_INT32, d.Value)
    End Try
  End Function

  ''' <summary>
  ''' Returns the current value of the expression as a Long Integer
  ''' </summary>
  Public Function GetLong(ctx As Context) As Long? Implements Term.GetLong
    Dim d = GetDecimal(ctx)
    If d Is Nothing Then Return Nothing
    Try
      ' Same rounding as GetInteger, to even at halves. Values outside the Int64 range are
      ' reported with the value.
      Return Convert.ToInt64(d.Value)
    Catch ex As Exception
      Throw New RuleException(Me.Node, ex, My.Resources.ERR_CONVERT_DECIMAL_TO_INT64, d.Value)
    End Try
  End Function

  ''' <summary>
  ''' Returns the current value of the expression as a String
  ''' </summary>
  Public Function GetString(ctx As Context) As String Implements Term.GetString
    Dim d = GetDecimal(ctx)
    If d Is Nothing Then Return Nothing
    Return CStr(d.Value)
  End Function

  ''' <summary>
  ''' Return the raw value
  ''' </summary>
  Public Function GetValue(ctx As Context) As Object Implements Term.GetValue
    Dim d = GetDecimal(ctx)
    If d Is Nothing Then Return Nothing
    Return d.Value
  End Function

  ''' <summary>
  ''' Returns True if the expression has a value
  ''' </summary>
  Public Function HasValue(ctx As Context) As Boolean Implements Term.HasValue
    Return GetDecimal(ctx).HasValue
  End Function

#End Region

End Class

End Namespace
