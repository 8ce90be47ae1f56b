' Base for terms whose value is a nullable Boolean. Subclasses supply only GetBooleanValue, and
' each other typed getter goes through GetBoolean. A missing Boolean therefore becomes Nothing in
' every type, and True/False map to 1/0 in the numeric getters. Assignment and conversion to a
' date are always rejected with a RuleException naming the keyword.
Imports Sydatra.Convert
Imports System
Imports System.ComponentModel
Imports System.Linq.Expressions

Namespace Internals
	Public MustInherit Class BooleanTerm
		Implements Term

		Protected Sub New(ByVal node As TreeNode)
			_Node = node
		End Sub
		Public ReadOnly Property Node As TreeNode Implements Term.Node
		Public ReadOnly Property Keyword As String Implements Term.Keyword
			Get
				Return Node.Keyword
			End Get
		End Property

		Public Overridable Sub AssignTo(ByVal ctx As Context, ByVal that As Term) Implements Term.AssignTo
			Throw New RuleException(Node, My.Resources.ERR_TERM_NOT_ASSIGNABLE, Keyword)
		End Sub

		''' <summary>
		''' Returns Nothing when either side has no Boolean value. Otherwise Boolean.CompareTo
		''' orders False before True, so this = False and that = True gives a negative result.
		''' </summary>
		Public Overridable Function CompareTo(ByVal ctx As Context, ByVal that As Term, ByVal ignoreCase As Boolean) As Integer? Implements Term.CompareTo
			Dim val = GetBoolean(ctx)
			If Not val.HasValue Then Return Nothing
			Dim that_val = that.GetBoolean(ctx)
			If Not that_val.HasValue Then Return Nothing
			Return val.Value.CompareTo(that_val.Value)
		End Function

		Public Function GetDataType(ByVal ctx As Context) As DataType Implements Term.GetDataType
			Return DataType.Boolean
		End Function

		''' <summary>
		''' Rule exceptions are rethrown unchanged, which keeps the node they were raised on. Any
		''' other exception is wrapped with this node, and the keyword is prefixed to its message.
		''' </summary>
		Public Function GetBoolean(ByVal ctx As Context) As Boolean? Implements Term.GetBoolean
			Try
				Return GetBooleanValue(ctx)
			Catch err As RuleException
				Throw
			Catch ex As Exception
				Throw New RuleException(Node, ex, "{0}: {1}", Keyword, ex.Message)
			End Try
		End Function
		Protected MustOverride Function GetBooleanValue(ByVal ctx As Context) As Boolean?

		Public Function GetDate(ByVal ctx As Context) As Date? Implements Term.GetDate
			Throw New RuleException(Node, My.Resources.ERR_CONVERT_BOOL_TO_DATE, Keyword)
		End Function

		Public Function GetDecimal(ByVal ctx As Context) As Decimal? Implements Term.GetDecimal
			Dim val = GetBoolean(ctx)
			If Not val.HasValue Then Return Nothing
			Return If(val.Value, 1D, 0D)
		End Function

		Public Function GetInteger(ByVal ctx As Context) As Integer? Implements Term.GetInteger
			Dim val = GetBoolean(ctx)
			If Not val.HasValue Then Return Nothing
			Return If(val.Value, 1I, 0I)
		End Function

		Public Function GetLong(ByVal ctx As Context) As Long? Implements Term.GetLong
			Dim val = GetBoolean(ctx)
			If Not val.HasValue Then Return Nothing
			Return If(val.Value, 1L, 0L)
		End Function

		Public Function GetString(ByVal ctx As Context) As String Implements Term.GetString
			Dim val = GetBoolean(ctx)
			If Not val.HasValue Then Return Nothing
			' CStr of a Boolean gives "True" or "False".
			Return CStr(val.Value)
		End Function

		Public Function GetValue(ByVal ctx As Context) As Object Implements Term.GetValue
			Dim val = GetBoolean(ctx)
			If Not val.HasValue Then Return Nothing
			Return val.Value
		End Function

		Public Function HasValue(ByVal ctx As Context) As Boolean Implements Term.HasValue
			Return GetBoolean(ctx).HasValue
		End Function

	End Class
End Namespace
