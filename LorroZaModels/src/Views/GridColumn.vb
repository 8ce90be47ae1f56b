' Abstract description of one grid column, built from a query column and an optional view design
' column. The constructor fills shared defaults, and subclasses then adjust Style, Template,
' Format, Width or Title after calling it. Only the plain properties and Attributes reach JSON
' output, since the query column, view column and Style are marked ignored.
#Region " Imports "

Imports Sydatra

#End Region

Namespace Views

    <Serializable()> _
    Public MustInherit Class GridColumn

#Region " Public Properties "

        <Newtonsoft.Json.JsonIgnore()> _
        Public Property QueryColumn As LorroZa.Core.Queries.QueryColumn

        <Newtonsoft.Json.JsonIgnore()> _
        Public Property ViewColumn As LorroZa.Core.Queries.ViewDesignColumn

        Public Property Field As String

        Public Property Template As String

        Public Property Format As String

        Public Property Encoded As Boolean

        Public Property Sortable As Boolean

        Public Property Title As String

        Public Property Width As Nullable(Of Integer)

        ''' <summary>
        ''' Carries the style as a string for serialization, because Style itself is excluded from
        ''' JSON; assigning to it throws.
        ''' </summary>
        Public Overridable Property Attributes As Object

            Get
                Return GetAttributes()
            End Get

            Set(ByVal value As Object)
                Throw New InvalidOperationException
            End Set

        End Property

        <Newtonsoft.Json.JsonIgnore()> _
        Public Property Style As New GridColumnStyle

#End Region

#Region " Public Methods "

        ''' <summary>
        ''' Constructor
        ''' </summary>
        ''' <param name="viewColumn">Require: LorroZa.Core.Queries.ViewDesignColumn</param>
        ''' <param name="queryColumn">Require: LorroZa.Core.Queries.QueryColumn</param>
        ''' <remarks>ViewColumn is null for Bounds searchable column, filters, etc.</remarks>
        Public Sub New(ByVal viewColumn As LorroZa.Core.Queries.ViewDesignColumn, ByVal queryColumn As LorroZa.Core.Queries.QueryColumn)

            Me.QueryColumn = queryColumn
            Me.ViewColumn = viewColumn
            Field = queryColumn.Id
            ' Without a view column the width falls back to 150 and the title stays Nothing.
            Width = If(viewColumn IsNot Nothing, viewColumn.Width, 150)
            Sortable = True
            Title = If(viewColumn IsNot Nothing, viewColumn.GetFullName("{0} <span class='-pdjs-viewgrid-column-header-type-text'>({1})</span>"), Nothing)

        End Sub

#End Region

#Region " Protected Methods "

        ''' <summary>
        ''' Subclasses can override this to add attributes; the base object has a single style
        ''' member holding Style.ToString.
        ''' </summary>
        Protected Overridable Function GetAttributes() As Object
            Return New With {.style = Style.ToString}
        End Function

#End Region

    End Class

End Namespace
