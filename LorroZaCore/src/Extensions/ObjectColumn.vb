' An extension column that stores an object reference as an integer. Its SQL type is INT, imported
' values are converted with CInt, and query parameters bind as NHibernate Int32. After the base
' Persist, a column with no view gets a system view built from its column type's custom view ID
' and name. Concrete subclasses supply the rest.
#Region " Imports "

Imports Sydatra.Core.Internals
Imports NHibernate

#End Region

Namespace Extensions

    Public MustInherit Class ObjectColumn
        Inherits ExtensionColumn

#Region " Properties "

        Private _view As Queries.View

        <Auditable("viewId")>
        Public Overridable Property View As Queries.View
            Get
                Return _view
            End Get
            Protected Set(value As Queries.View)
                _view = value
            End Set
        End Property

#End Region

#Region " Constructors "

        Protected Sub New()
            MyBase.New()
        End Sub

        Protected Sub New(columnType As ExtensionColumnType, name As String, desc As String)
            MyBase.New(columnType, name, desc)
        End Sub

#End Region

#Region " Public Methods "

        Public Overrides Sub Persist()
            MyBase.Persist()

            ' Create required view if not defined...
            If View Is Nothing Then
                ' Runs only while View is Nothing, so later Persist calls keep the first view
                ' created.
                View = Queries.View.CreateSystemView(ColumnType.ViewCustomID, ColumnType.Name, Nothing)
            End If

        End Sub

        Protected Friend Overrides Function GetColumnSQL() As String
            Return "INT"
        End Function

        Protected Friend Overrides Function ImportObject(obj As Object) As Object
            ' Nothing stays Nothing. CInt turns "42" into 42 and rounds halves to even, so 2.5
            ' gives 2 and 3.5 gives 4.
            If obj Is Nothing Then Return Nothing Else Return CInt(obj)
        End Function

        Protected Friend Overrides Sub SetParameter(q As IQuery, name As String, obj As Object)
            q.SetParameter(name, obj, NHibernateUtil.Int32)
        End Sub

#End Region

    End Class

End Namespace
