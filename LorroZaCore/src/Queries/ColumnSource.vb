' Pairs a query column with three display strings: its name, the names of the sources using it and
' its source path. One constructor asks the column itself for its sources, while the other takes
' them from a single given Source.
Namespace Queries
    Public NotInheritable Class ColumnSource

        ''' <summary>
        ''' The parts a column search matches keywords against, one bit each (the user's
        ''' QuerySearchColumnMatch, see ColumnSearch): the column name, its source's name and
        ''' its source's path.
        ''' </summary>
        <Flags()>
        Public Enum SearchColumn
            ''' <summary>
            ''' The values are distinct bits, so parts can be combined; for example, Name Or FoundIn
            ''' is 5.
            ''' </summary>
            Name = 1
            UsedBy = 2
            FoundIn = 4
        End Enum

        Private _Column As QueryColumn
        Private _Name As String
        Private _UsedBy As String
        Private _FoundIn As String

        Public ReadOnly Property Column() As QueryColumn
            Get
                Return _Column
            End Get
        End Property
        Public ReadOnly Property Name() As String
            Get
                Return _Name
            End Get
        End Property
        Public ReadOnly Property UsedBy() As String
            Get
                Return _UsedBy
            End Get
        End Property
        Public ReadOnly Property FoundIn() As String
            Get
                Return _FoundIn
            End Get
        End Property

        Friend Sub New(ByVal col As QueryColumn, ByVal colName As String)
            _Column = col
            _Name = colName
            ' When the column reports no source names or path, the text N/A is stored instead of
            ' Nothing.
            _UsedBy = If(col.GetSourceNames(), "N/A")
            _FoundIn = If(col.GetSourcePath(), "N/A")
        End Sub
        Friend Sub New(ByVal col As QueryColumn, ByVal colName As String, ByVal src As QueryColumn.Source)
            _Column = col
            _Name = colName
            _UsedBy = src.Name
            _FoundIn = src.Path
        End Sub
    End Class
End Namespace
