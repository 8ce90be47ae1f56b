Namespace Internals

''' <summary>
''' An expression that has a Long Integer value
''' </summary>
Public MustInherit Class LongTerm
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
  ''' Subclasses supply the raw value here. Callers go through GetLong, which wraps failures.
  ''' </summary>
  Protected MustOverride Function GetLongValue(ctx As Context) As Long?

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

    ' The other term is converted to Int64. A date therefore compares by its ticks, and a decimal
    ' is rounded half to even first.
    Dim thisV = Me.GetLong(ctx)
    If Not thisV.HasValue Then Return Nothing

    Dim thatV = that.GetLong(ctx)
    If Not thatV.HasValue Then Return Nothing

    Return thisV.Value.CompareTo(thatV.Value)
  End Function

  ''' <summary>
  ''' The common DataType that represents the value 
  ''' (which may have something different than the expression type)
  ''' </summary>
  Public Function GetDataType(ctx As Context) As DataType Implements Term.GetDataType
    Return DataType.Long
  End Function

  ''' <summary>
  ''' Returns the current value of the expression as a Boolean
  ''' </summary>
  Public Function GetBoolean(ctx As Context) As Boolean? Implements Term.GetBoolean
    Dim i = GetLong(ctx)
    If i Is Nothing Then Return Nothing
    ' Any nonzero value is True.
    Return i.Value <> 0
  End Function

  ''' <summary>
  ''' Returns the current DateTime value of the expression
  ''' </summary>
  Public Function GetDate(ctx As Context) As Date? Implements Term.GetDate
    Dim i = GetLong(ctx)
    If i Is Nothing Then Return Nothing
    ' The value is taken as ticks. It must lie between 0 and Date.MaxValue.Ticks, or the Date
    ' constructor throws.
    Return New Date(i.Value)
  End Function

  ''' <summary>
  ''' Returns the current value of the expression as a Decimal
  ''' </summary>
  Public Function GetDecimal(ctx As Context) As Decimal? Implements Term.GetDecimal
    Dim i = GetLong(ctx)
    If i Is Nothing Then Return Nothing
    ' Decimal holds every Int64 exactly, so no precision is lost.
    Return i.Value
  End Function

  ''' <summary>
  ''' Returns the current value of the expression as an Integer
  ''' </summary>
  Public Function GetInteger(ctx As Context) As Integer? Implements Term.GetInteger
    Dim i = GetLong(ctx)
    If i Is Nothing Then Return Nothing
    Try
      ' CInt throws OverflowException outside the Int32 range, for example at 2147483648. That
      ' value is then reported in the RuleException.
      Return CInt(i.Value)
    Catch ex As Exception
      Throw New RuleException(Me.Node, ex, My.Resources.ERR_CONVERT_INT64_TO_INT32, i.Value)
    End Try
  End Function

  ''' <summary>
  ''' Returns the current value of the expression as a Long Integer
  ''' </summary>
  Public Function GetLong(ctx As Context) As Long? Implements Term.GetLong
    ' A RuleException passes through unchanged. Any other exception is wrapped with this node and
    ' keyword.
    Try
      Return GetLongValue(ctx)
    Catch ex As RuleException
      Throw
    Catch ex As Exception
      Throw New RuleException(Me.Node, ex, "{0}: {1}", Me.Keyword, ex.Message)
    End Try
  End Function

  ''' <summary>
  ''' Returns the current value of the expression as a String
  ''' </summary>
  Public Function GetString(ctx As Context) As String Implements Term.GetString
    Dim i = GetLong(ctx)
    If i Is Nothing Then Return Nothing
    Return CStr(i.Value)
  End Function

  ''' <summary>
  ''' Return the raw value
  ''' </summary>
  Public Function GetValue(ctx As Context) As Object Implements Term.GetValue
    Dim i = GetLong(ctx)
    If i Is Nothing Then Return Nothing
    Return i.Value
  End Function

  ''' <summary>
  ''' Returns True if the expression has a value
  ''' </summary>
  Public Function HasValue(ctx As Context) As Boolean Implements Term.HasValue
    Return GetLong(ctx).HasValue
  End Function

#End Region

End Class

End Namespace
