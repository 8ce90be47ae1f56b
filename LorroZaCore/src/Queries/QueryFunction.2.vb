' Defines SQL functions read from the query configuration, each of which wraps a column expression
' in configured prefix and suffix text. A function can also be offered to the client as a context
' column. Instances are built only from XML and kept in a shared table keyed by id, which
' InitFunctions fills.
Imports Sydatra.Data.Core.Providers
Imports System.Xml.Linq

Namespace Queries
	Friend Class QueryFunction
		Implements IContextExpressionFactory

		Private ReadOnly Property Id As String
		Private ReadOnly Property Name As String
		Private ReadOnly Property PrefixSQL As String
		Private ReadOnly Property SuffixSQL As String

#Region "Context Factory"

		''' <summary>
		''' The path and index are ignored; the column carries this function's id, with its name as
		''' the label.
		''' </summary>
		Public Function CreateExpression(ByVal path As ContextPath, ByVal index As Integer) As Object Implements IContextExpressionFactory.CreateExpression
			Dim col As ContextExpressionFactory.Column = ContextExpressionFactory.Column.Create()
			col.Column = Id
			col.Label = Name
			Return col
		End Function

#End Region

		''' <summary>
		''' For example, a prefix of UPPER( and a suffix of ) turn t.Name into UPPER(t.Name). If
		''' only one side is set, the missing side concatenates as empty.
		''' </summary>
		Friend Function ToSQL(ByVal column As String) As String

			If Not HasValues Then
				Return column
            Else
                Return PrefixSQL + column + SuffixSQL
            End If

		End Function

		''' <summary>
		''' Determines whether this function has any prefix or suffix SQL
		''' </summary>
		Private ReadOnly Property HasValues() As Boolean
			Get
				Return PrefixSQL IsNot Nothing OrElse SuffixSQL IsNot Nothing
			End Get
		End Property

#Region "Construction"

		''' <summary>
		''' An absent or self-closing prefix or suffix element leaves that part as Nothing, so it
		''' does not count toward HasValues.
		''' </summary>
		Private Sub New(ByVal x As XElement)
			Id = x.@id
            Name = x.ChildValue(XName.Get("name"))
            Dim pre As XElement = x.FirstChild(XName.Get("prefix"))
            Dim suf As XElement = x.FirstChild(XName.Get("suffix"))
            PrefixSQL = If(pre IsNot Nothing AndAlso Not pre.IsEmpty, pre.Value, Nothing)
            SuffixSQL = If(suf IsNot Nothing AndAlso Not suf.IsEmpty, suf.Value, Nothing)
        End Sub

#End Region

#Region "Query Config"

        Private Shared _functions As Dictionary(Of String, QueryFunction) = Nothing
        Private Shared _initLock As New Object

        Private Shared Sub Init()
            SyncLock _initLock
                If _functions Is Nothing Then

                    Dim x As XElement = Application.LoadDocument("Query.cfg.xml").Root.Element(XName.Get("functions"))
                    InitFunctions(x)

                End If
            End SyncLock
        End Sub

        ''' <summary>
        ''' Replaces the whole table. Every child element becomes a function, and when an id
        ''' repeats, the last element read wins.
        ''' </summary>
        Friend Shared Sub InitFunctions(ByVal x As XElement)
            _functions = New Dictionary(Of String, QueryFunction)
            For Each xe As XElement In x.Elements
                Dim f As New QueryFunction(xe)
                _functions(f.Id) = f
            Next
        End Sub


#End Region

    End Class

End Namespace
