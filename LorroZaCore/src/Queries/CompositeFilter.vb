' Joins child filters with one logical operator into a parenthesised predicate. ToSQL and
' SetParameters walk the children in the same order and bump the shared ByRef index before each
' child after the first, so three leaf children starting at 0 use f0, f1 and f2. A nested
' composite leaves index at its last used value and numbering resumes from there, which keeps
' every placeholder matched to the value bound for it.
Imports System.Text
Imports NHibernate

Namespace Queries

    Public NotInheritable Class CompositeFilter : Inherits FilterExpression

        Private _Filters As New List(Of FilterExpression)
        Private _Operator As LogicalOperator

        Public ReadOnly Property Filters() As List(Of FilterExpression)
            Get
                Return _Filters
            End Get
        End Property

        Public ReadOnly Property [Operator]() As LogicalOperator
            Get
                Return _Operator
            End Get
        End Property

        ''' <summary>
        ''' Rebuilt from the children on every read, so filters added later contribute their joins;
        ''' duplicate ids are kept.
        ''' </summary>
        Friend Overrides ReadOnly Property JoinIDs As List(Of String)
            Get
                Dim joins As New List(Of String)
                For Each filter As FilterExpression In Filters
                    joins.AddRange(filter.JoinIDs)
                Next
                Return joins
            End Get
        End Property

        Public Sub New(ByVal oper As LogicalOperator)
            _Operator = oper
        End Sub

        Friend Overrides Sub SetParameters(ByVal q As IQuery, ByRef index As Integer)

            If Filters.Count > 0 Then
                Me.Filters(0).SetParameters(q, index)
                For i As Integer = 1 To Me.Filters.Count - 1
                    index += 1
                    Me.Filters(i).SetParameters(q, index)
                Next
            End If

        End Sub

        Friend Overrides Function ToSQL(ByVal q As Query, ByRef index As Integer) As String

            If Me.Filters.Count = 0 Then
                ' An empty composite yields an always-true predicate and binds no parameters.
                Return "1=1"
            ElseIf Me.Filters.Count = 1 Then
                Return Me.Filters(0).ToSQL(q, index)
            End If

            Dim SQL As New StringBuilder()
            SQL.Append("(")
            SQL.Append(Filters(0).ToSQL(q, index))

            Dim op As String
            If [Operator] = LogicalOperator.AND Then
                op = " AND "
            Else
                ' Any operator other than AND is treated as OR.
                op = " OR "
            End If

            For i As Integer = 1 To Me.Filters.Count - 1
                index += 1
                SQL.Append(op)
                SQL.Append(Me.Filters(i).ToSQL(q, index))

            Next
            SQL.Append(")")

            Return SQL.ToString()

        End Function

    End Class

End Namespace
