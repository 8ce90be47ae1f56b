' Names a piece of join SQL so that a query can include it only when a selected column, filter or
' ordering refers to its id.
Imports System.Xml.Linq

Namespace Queries
	Friend NotInheritable Class QueryJoin
		Inherits QuerySQL

		Friend Sub New(ByVal id As String, ByVal sql As String)
			MyBase.New(sql)
			Me.Id = id
		End Sub

		''' <summary>
		''' The arguments fill the {0}-style placeholders of the SQL before it is stored.
		''' </summary>
		Friend Sub New(ByVal id As String, ByVal sql As String, ByVal ParamArray args() As Object)
			MyBase.New(String.Format(sql, args))
			Me.Id = id
		End Sub

		Friend Sub New(ByVal e As XElement, Optional ByVal def As QueryJoin = Nothing)
			MyBase.New(e, def)
			Me.Id = e.@id
		End Sub

        Private _id As String
        ''' <summary>
        ''' Blank ids are rejected, because joins are matched to columns and filters by id.
        ''' </summary>
        Friend Property Id As String
            Get
                Return _id
            End Get
            Private Set(value As String)
                If String.IsNullOrWhiteSpace(value) Then
                    Throw New ArgumentNullException("Id")
                End If
                _id = value
            End Set
        End Property

    End Class

End Namespace
