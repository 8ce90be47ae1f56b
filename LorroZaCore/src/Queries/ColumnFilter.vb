' Turns one column condition into an SQL predicate and binds its value as an NHibernate query
' parameter. The constructor copies the column's SQL, type, size, scale and joins, resolves the
' operator and lets it prepare the value. ToSQL and SetParameters must receive the same index so
' that the placeholder ":f<index>" in the text matches the bound name. Null operators emit no
' placeholder and bind nothing, list operators bind a parsed list, and all other operators bind a
' single typed value.
Imports System.Text
Imports NHibernate
Imports Sydatra.Data

Namespace Queries

    ''' <summary>
    ''' Represents a column based filter
    ''' </summary>
    Friend NotInheritable Class ColumnFilter : Inherits FilterExpression

        Private ReadOnly FilterType As System.Type
        Private ReadOnly FilterSize, FilterScale As Integer
        Private ReadOnly FilterSQL As String
        Private ReadOnly Functions As IEnumerable(Of QueryFunction)
        Private ReadOnly [Operator] As OperatorInfo
        Private ReadOnly ReturnType As System.Type
        Private ReadOnly Value As Object

        Friend Sub New(ByVal def As QueryColumn, ByVal oper As FilterOperator,
                       ByVal filterValue As Object, ByVal ParamArray funcs As QueryFunction())

            FilterType = def.FilterType
            FilterSize = def.FilterSize
            FilterScale = def.FilterScale
            FilterSQL = def.FilterSQL

            JoinIDs.AddRange(def.JoinIDs)

            ' regular filter
            Me.Operator = OperatorInfo.GetOperator(oper)
            ' The operator normalises the raw value against the column type before it is stored;
            ' SetParameter and SetParameterList later convert this prepared value, not the
            ' caller's original.
            Me.Value = Me.Operator.PrepValue(filterValue, Me.FilterType)

            Functions = QueryFunction.ToList(funcs)
            ' When the function chain yields a return type, it replaces FilterType when choosing
            ' how to bind, since the compared expression is then the function result.
            ReturnType = QueryFunction.ToReturnType(Functions)

        End Sub

        Friend Overrides Sub SetParameters(ByVal q As IQuery, ByRef index As Integer)

            If [Operator].IsNullOperator Then Exit Sub

            Dim paramName As String = GetParameterName(index)

            If [Operator].IsListOperator Then
                SetParameterList(q, paramName)
            Else
                SetParameter(q, paramName)
            End If

        End Sub

        Friend Overrides Function ToSQL(ByVal q As Query, ByRef index As Integer) As String

            If [Operator].IsTagOperator Then
                ' Tag operators receive the raw column SQL and the bare parameter name through
                ' their own format string, so the function chain is not applied here.
                Return String.Format([Operator].SQL, Me.FilterSQL, GetParameterName(index))
            Else
                Dim SQL As New StringBuilder()
                SQL.Append(QueryFunction.ToSQL(Me.FilterSQL, Functions))
                SQL.Append(" ").Append([Operator].SQL)

                If Not [Operator].IsNullOperator Then

                    ' The placeholder is wrapped in parentheses; index 2 appends " ( :f2 )",
                    ' followed by the operator's suffix when it has one.
                    SQL.Append(" ( :")
                    SQL.Append(GetParameterName(index))
                    SQL.Append(" )")

                    If [Operator].HasSuffix Then SQL.Append(" ").Append([Operator].Suffix)

                End If
                Return SQL.ToString()
            End If

        End Function

        Private Function GetParameterName(ByVal index As Integer) As String
            Return "f" & index
        End Function

        Private Sub SetParameter(ByVal q As IQuery, ByVal name As String)

            Dim vType As System.Type = ReturnType
            If vType Is Nothing Then vType = FilterType

            Select Case vType
                Case GetType(DateTime)
                    q.SetDateTime(name, CDate(Value))
                Case GetType(Decimal)
                    ' Decimals are bound with the column's FilterSize and FilterScale.
                    q.SetDecimal(name, CDec(Value), FilterSize, FilterScale)
                Case GetType(Integer)
                    q.SetInt32(name, CInt(Value))
                Case GetType(Long)
                    q.SetInt64(name, CLng(Value))
                Case GetType(String)
                    q.SetString(name, CStr(Value))
                Case Else
                    Throw New NotSupportedException(
                        String.Format("FilterType '{0}' not supported!", vType.FullName))
            End Select

        End Sub

        Private Sub SetParameterList(ByVal q As IQuery, ByVal name As String)

            ' The prepared value is read as a comma-separated string with empty pieces dropped, so
            ' "3,,5," yields {"3","5"}; an Integer type then converts each piece with CInt, which
            ' throws on non-numeric text.
            Dim vals() As String =
                    CStr(Value).Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)

            Dim fType As System.Type = ReturnType
            If fType Is Nothing Then fType = FilterType

            Select Case fType
                Case GetType(Integer)
                    Dim ivals() As Integer =
                            (From val As String In vals Select CInt(val)).ToArray()
                    q.SetParameterList(name, ivals)
                Case GetType(String)
                    q.SetParameterList(name, vals)
                Case Else
                    Throw New NotSupportedException(
                        String.Format("FilterType '{0}' not supported!", fType.FullName))
            End Select

        End Sub

    End Class

End Namespace
