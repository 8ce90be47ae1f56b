' Converts view columns into plain models whose ToDictionary gives the keys sent out. The base
' model has id, name and sysname, and the design and bounds models add width, usedBy and sources.
' The constructors read each column through casts to QueryColumnRef and ViewColumn to get ids,
' names and source data.
Imports LorroZa.Core.Queries

Namespace Views
    Public Class ViewColumnModel
        Public Property ID As String
        Public Property Name As String
        Public Property DefaultName As String

        Public Sub New()
        End Sub
        ''' <summary>
        ''' DefaultName is sent as "sysname". Subclasses extend this dictionary, so they must use
        ''' other keys, since Add throws on a duplicate key.
        ''' </summary>
        Public Overridable Function ToDictionary() As Dictionary(Of String, Object)
            Dim dict As New Dictionary(Of String, Object)
            dict.Add("id", ID)
            dict.Add("name", Name)
            dict.Add("sysname", DefaultName)
            Return dict
        End Function
    End Class

    Public Class ViewDesignColumnModel
        Inherits ViewColumnModel
        Public Property UsedBy As String
        Public Property Width As Integer?
        Public Property Sources As IList(Of String)

        Public Sub New()
        End Sub
        ''' <summary>
        ''' The id, source names and source paths come from the column's QueryColumnRef side, and
        ''' the display name from its ViewColumn side.
        ''' </summary>
        Public Sub New(column As ViewDesignColumn)
            Me.ID = CType(column, QueryColumnRef).Id
            Me.UsedBy = CType(column, QueryColumnRef).QueryColumn.GetSourceNames()
            Me.Sources = CType(column, QueryColumnRef).QueryColumn.GetSourcePaths()
            Me.Name = CType(column, ViewColumn).Name
            ' Width is nullable, so a column without a width is sent as null.
            Me.Width = column.Width
            Me.DefaultName = column.DefaultName
        End Sub

        Public Overrides Function ToDictionary() As Dictionary(Of String, Object)
            Dim dict As Dictionary(Of String, Object)
            dict = MyBase.ToDictionary()
            dict.Add("width", Me.Width)
            dict.Add("usedBy", Me.UsedBy)
            dict.Add("sources", Me.Sources)
            Return dict
        End Function
    End Class

    Public Class ViewBoundsColumnModel
        Inherits ViewColumnModel
        Public Property UsedBy As String
        Public Property Width As Integer?
        Public Property Sources As IList(Of String)

        Public Sub New()
        End Sub
        ''' <summary>
        ''' Unlike the design model, Width is not assigned here, so it stays Nothing and
        ''' ToDictionary writes it as null.
        ''' </summary>
        Public Sub New(column As ViewBoundsColumn)
            Me.ID = CType(column, QueryColumnRef).Id
            Me.UsedBy = CType(column, QueryColumnRef).QueryColumn.GetSourceNames()
            Me.Sources = CType(column, QueryColumnRef).QueryColumn.GetSourcePaths()
            Me.Name = CType(column, ViewColumn).Name
            Me.DefaultName = CType(column, QueryColumnRef).DefaultName
        End Sub

        Public Overrides Function ToDictionary() As Dictionary(Of String, Object)
            Dim dict As Dictionary(Of String, Object)
            dict = MyBase.ToDictionary()
            dict.Add("width", Me.Width)
            dict.Add("usedBy", Me.UsedBy)
            dict.Add("sources", Me.Sources)
            Return dict
        End Function
    End Class

    Public Class ViewSearchColumnModel
        Inherits ViewColumnModel
        Public Sub New()
        End Sub
        ''' <summary>
        ''' Takes only the id, name and default name; no sources or width are kept.
        ''' </summary>
        Public Sub New(column As ViewSearchColumn)
            Me.ID = CType(column, QueryColumnRef).Id
            Me.Name = column.Name
            Me.DefaultName = CType(column, QueryColumnRef).DefaultName
        End Sub
    End Class

End Namespace
