' Wraps a SQL fragment read from configuration, with an optional depth number that ApplyDepth
' substitutes into its {0} placeholder; joins build on this class.
Imports System.Xml.Linq
Imports Sydatra.Data

Namespace Queries
	Friend Class QuerySQL
		Friend Sub New(ByVal sql As String)
			Me.SQL = sql
		End Sub

		''' <summary>
		''' The SQL comes from the sql attribute, else the trimmed element text, else the default's
		''' SQL, and otherwise stays Nothing. Depth is parsed from the depth attribute, which throws
		''' if it is not an integer, and is otherwise inherited from the default.
		''' </summary>
		Friend Sub New(ByVal e As XElement, ByVal def As QuerySQL)
			If e.@sql IsNot Nothing Then
				Me.SQL = e.@sql
            ElseIf Not e.IsEmpty Then
                Me.SQL = e.Value.Trim()
            ElseIf def IsNot Nothing Then
                Me.SQL = def.SQL
            End If
            If e.@depth IsNot Nothing Then
                Me.Depth = Integer.Parse(e.@depth)
            Else
                If def IsNot Nothing Then
                    If def.Depth IsNot Nothing Then
                        Me.Depth = def.Depth
                    End If
                End If
            End If
		End Sub

		''' <summary>
		''' For example, SQL containing {0} with a Depth of 3 yields that SQL with 3 in place of
		''' {0}.
		''' </summary>
		Friend Function ApplyDepth() As String
			If Depth IsNot Nothing Then
				Return String.Format(SQL, Depth.Value)
			Else
				Return SQL
			End If
		End Function

        Friend Shared Function CleanValue(ByVal e As XElement) As String
            Return CurrentSession.CleanSQL(e.Value)
        End Function

        Private _sql As String
        Friend Property SQL As String
            Get
                Return _sql
            End Get
            Private Set(value As String)
                _sql = value
            End Set
        End Property

        Private Property Depth As Integer?

    End Class

End Namespace
