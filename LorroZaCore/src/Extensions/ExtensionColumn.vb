' Base class for a user-defined column of an extension. It holds the column's metadata, keeps the
' extension's database table in step with it, and loads columns by an "extension:column" custom ID
' pair. A column is attached through ExtensionColumnCollection.Add, which sets Extension and then
' calls Persist. Persist assigns the next column index, saves the row, adds the physical column
' through ExtensionSQL and rebuilds unique constraints. Renames, uniqueness changes and Delete
' also work through ExtensionSQL and the owning Extension. Subclasses supply the SQL type through
' GetColumnSQL, and they may change how values are stored or bound through ImportObject and
' SetParameter.
Option Strict On
Option Explicit On

Imports System
Imports Sydatra.Core.Extensions
Imports Sydatra.Data
Imports Sydatra.Data.Entities
Imports Sydatra.Data.Audit

Namespace Extensions
Public MustInherit Class ExtensionColumn
    Inherits ElementBase(Of ExtensionColumn, Integer)

#Region "Events"

    ''' <summary>
    ''' The event is Shared, so one handler receives the event for every column. Delete raises it
    ''' before it updates unique constraints and drops the table column.
    ''' </summary>
    Public Shared Event PreDelete(ByVal col As ExtensionColumn)
#End Region

#Region "Properties"
    Private _ext As Extension
    <Auditable("ExtensionId")> _
    Public Overridable Property Extension() As Extension
        Get
            Return _ext
        End Get
        Protected Friend Set(ByVal value As Extension)
            _ext = value
        End Set
    End Property

    Private _columnType As ExtensionColumnType
    <Auditable("ColumnTypeId")> _
    Public Overridable Property ColumnType() As ExtensionColumnType
        Get
            Return _columnType
        End Get
        Protected Set(ByVal value As ExtensionColumnType)
            _columnType = value
        End Set
    End Property

    ''' <summary>
    ''' Persist assigns this once from Extension.GetNextIndex. When ColumnName is blank it names the
    ''' table column, so index 7 gives Col_7.
    ''' </summary>
    Private _columnIndex As Integer
    <Auditable()> _
    Protected Friend Overridable Property ColumnIndex() As Integer
        Get
            Return _columnIndex
        End Get
        Protected Set(ByVal value As Integer)
            _columnIndex = value
        End Set
    End Property

    Private _columnName As String
    <Auditable()> _
 Public Overridable Property ColumnName() As String
        Get
            Return _columnName
        End Get
        Protected Set(ByVal value As String)
            _columnName = value
        End Set
    End Property

    Private _customId As String
    <Auditable()> _
 Public Overridable Property CustomId() As String
        Get
            Return _customId
        End Get
        Protected Set(ByVal value As String)
            _customId = value
        End Set
    End Property

    Private _tooltip As String
    ''' <summary>
    ''' A blank or whitespace-only tooltip is stored and returned as Nothing, so callers only need
    ''' to test for Nothing.
    ''' </summary>
    <Auditable()> _
 Public Overridable Property Tooltip() As String
        Get
            If String.IsNullOrWhiteSpace(_tooltip) Then
                Return Nothing
            Else
                Return _tooltip
            End If
        End Get
        Set(ByVal value As String)
            If String.IsNullOrWhiteSpace(value) Then
                _tooltip = Nothing
            Else
                _tooltip = value
            End If
        End Set
    End Property

    Private _isUnique As Boolean
    <Auditable()> _
    Public Overridable Property IsUnique() As Boolean
        Get
            Return _isUnique
        End Get
        Protected Set(ByVal value As Boolean)
            _isUnique = value
        End Set
    End Property
    ''' <summary>
    ''' A column may be unique only when it is attached to an extension whose IsList is true.
    ''' SetUnique and ExtensionColumnCollection.Add both enforce this.
    ''' </summary>
    Public Overridable ReadOnly Property IsUniqueAllowed() As Boolean
        Get
            Return Me.Extension IsNot Nothing AndAlso Me.Extension.IsList
        End Get
    End Property

    <Auditable()> _
    Public Overridable Property IsReadOnly As Boolean

    ''' <summary>
    ''' These return Nothing here, and the three FK_ properties are overridable for subclasses.
    ''' </summary>
    Protected Friend Overridable ReadOnly Property FK_TableName As String
        Get
            Return Nothing
        End Get
    End Property

    Protected Friend Overridable ReadOnly Property FK_ColumnName As String
        Get
            Return Nothing
        End Get
    End Property

    Protected Friend Overridable ReadOnly Property FK_ConstraintName As String
        Get
            Return Nothing
        End Get
    End Property

    Public MustOverride ReadOnly Property ColumnClass As String

#End Region

#Region "Constructors"
    Protected Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' The name and description go to the base element. A column type is required, and
    ''' ExtensionColumnType.CreateColumn passes itself here.
    ''' </summary>
    Protected Sub New(ByVal colType As ExtensionColumnType, ByVal name As String, ByVal desc As String)
        MyBase.New(name, desc)
        If (colType Is Nothing) Then Throw New System.ArgumentNullException("colType")
        Me.ColumnType = colType
    End Sub

#End Region

#Region "Methods"
    ''' <summary>
    ''' Subclasses return the SQL type of the physical column, as BooleanColumn returns BIT.
    ''' </summary>
    Protected Friend MustOverride Function GetColumnSQL() As String

    ''' <summary>
    ''' The value as stored, from the value given by a caller; kinds of column that store
    ''' something else than what they are given override this.
    ''' </summary>
    Protected Friend Overridable Function ImportObject(obj As Object) As Object
        Return obj
    End Function

    ''' <summary>
    ''' Binds a value of the column to a query parameter.
    ''' </summary>
    Protected Friend Overridable Sub SetParameter(q As NHibernate.IQuery, name As String, obj As Object)
        If obj Is Nothing Then
            ' A null has no type of its own to bind with.
            q.SetParameter(name, Nothing, NHibernate.NHibernateUtil.String)
        Else
            q.SetParameter(name, obj)
        End If
    End Sub

    ''' <summary>
    ''' Nothing happens for a column that was never saved (Id 0), or when the owning collection's
    ''' Delete returns True. Otherwise the steps run in this order: PreDelete, a rebuild of the
    ''' extension's unique constraints if this column was unique, the table column drop, and the row
    ''' delete.
    ''' </summary>
    Public Overrides Sub Delete()
        If (Me.Id = 0) OrElse (Me.Extension.Columns.Delete(Me)) Then Return
        RaiseEvent PreDelete(Me)
        If Me.IsUnique Then Me.Extension.UpdateUniqueConstraints()
        ExtensionSQL.DropColumn(Me)
        MyBase.Delete()
    End Sub

    ''' <summary>
    ''' A column that already has an Id is already saved, so this runs only once. The index is set
    ''' before MyBase.Persist so that it is saved with the row. The row is saved before the table
    ''' column is added, and unique constraints are rebuilt last.
    ''' </summary>
    Public Overrides Sub Persist()
        If (Me.Id <> 0) Then Return
        If (Me.Extension Is Nothing) Then Throw New System.InvalidOperationException("The Column must be added to an Extension!")
        Me.ColumnIndex = Me.Extension.GetNextIndex()
        MyBase.Persist()
        ExtensionSQL.AddColumn(Me)
        If Me.IsUnique Then Me.Extension.UpdateUniqueConstraints()
    End Sub

    ''' <summary>
    ''' The effective names are compared without regard to case. Renaming "Price" to "PRICE" returns
    ''' False and changes nothing, and so does setting "col_3" on an unnamed column at index 3,
    ''' since both resolve to Col_3. For a saved column the table column is renamed before
    ''' ColumnName changes.
    ''' </summary>
    Public Overridable Function SetColumnName(ByVal newName As String) As Boolean
        newName = newName.TrimOrNull()
        If (String.Equals(Me.GetBaseColumnName(newName), Me.GetBaseColumnName(), StringComparison.OrdinalIgnoreCase)) Then Return False
        If Me.Id <> 0 Then ExtensionSQL.RenameColumn(Me, Me.GetBaseColumnName(newName))
        Me.ColumnName = newName
        Return True
    End Function

    ''' <summary>
    ''' A new custom ID is checked against the NotUnique query for this extension. Setting the same
    ''' ID in a different case, or clearing it to Nothing, skips the check. With safe True a clash
    ''' returns False instead of throwing.
    ''' </summary>
    Public Overridable Function SetCustomId(ByVal customId As String, ByVal Optional safe As Boolean = False) As Boolean
        If (Me.Extension Is Nothing) Then Throw New System.InvalidOperationException("The Column must be added to an Extension!")
        customId = customId.TrimOrNull()
        If (customId IsNot Nothing) AndAlso (Not String.Equals(customId, Me.CustomId, StringComparison.OrdinalIgnoreCase)) AndAlso NotUnique(Me.Extension.Id, customId) Then
            If safe Then Return False
            Throw New ArgumentException("A unique Custom ID is required!")
        Else
            Me.CustomId = customId
            Return True
        End If
    End Function

    ''' <summary>
    ''' Turning uniqueness on requires IsUniqueAllowed, but turning it off does not. The method
    ''' returns False when the flag would not change; otherwise it sets the flag and rebuilds the
    ''' extension's unique constraints.
    ''' </summary>
    Public Overridable Function SetUnique(ByVal unique As Boolean) As Boolean
        If unique AndAlso (Not Me.IsUniqueAllowed) Then Throw New NotSupportedException("Columns may only be unique if the Extension is set, and Extension.IsList is true!")
        If (Me.IsUnique = unique) Then Return False
        Me.IsUnique = unique
        Me.Extension.UpdateUniqueConstraints()
        Return True
    End Function

    ''' <summary>
    ''' The ID must have exactly two colon-separated parts, and each part is trimmed. "a:b:c" or "a"
    ''' gives False without running a query.
    ''' </summary>
    Public Shared Function Exists(ByVal id As String) As Boolean
        Dim parts = id.Split(":"c)
        If (parts.Length <> 2) Then Return False
        Dim extID = parts(0).Trim()
        Dim colID = parts(1).Trim()
        Return GetQuery("ExtensionColumn.Exists").SetAnsiString("ext", extID).SetAnsiString("col", colID).Exists()
    End Function

    ''' <summary>
    ''' The ID uses the same "ext:col" form as Exists. Any other shape returns Nothing without a
    ''' query.
    ''' </summary>
    Public Overloads Shared Function Load(ByVal id As String) As ExtensionColumn
        Dim parts = id.Split(":"c)
        If (parts.Length <> 2) Then Return Nothing
        Dim extID = parts(0).Trim()
        Dim colID = parts(1).Trim()
        Return Load(extID, colID)
    End Function

    Public Overloads Shared Function Load(ByVal extID As String, ByVal colID As String) As ExtensionColumn
        Return GetQuery("ExtensionColumn.Load").SetAnsiString("ext", extID).SetAnsiString("col", colID).Result(Of ExtensionColumn)()
    End Function

    ''' <summary>
    ''' A column that was never saved has no table column to alter. For a unique column, the
    ''' extension's unique constraint is dropped before the change and added again after it.
    ''' </summary>
    Protected Overridable Sub AlterColumn()
        If Me.Id = 0 Then Return
        If Me.IsUnique Then ExtensionSQL.DropUniqueConstraint(Me.Extension)
        ExtensionSQL.AlterColumn(Me)
        If Me.IsUnique Then ExtensionSQL.AddUniqueConstraint(Me.Extension)
    End Sub

    ''' <summary>
    ''' The effective name is bracketed for SQL, and any closing bracket inside it is doubled. "a]b"
    ''' becomes "[a]]b]", and an unnamed column at index 5 becomes "[Col_5]".
    ''' </summary>
    Protected Friend Overridable Function GetColumnName() As String
        Return "[" & Me.GetBaseColumnName().Replace("]", "]]") & "]"
    End Function

    Private Function GetBaseColumnName() As String
        Return GetBaseColumnName(Me.ColumnName)
    End Function

    ''' <summary>
    ''' A blank or whitespace-only name falls back to "Col_" plus ColumnIndex.
    ''' </summary>
    Private Function GetBaseColumnName(ByVal name As String) As String
        If String.IsNullOrWhiteSpace(name) Then
            Return "Col_" & Me.ColumnIndex
        Else
            Return name
        End If
    End Function

    ''' <summary>
    ''' Runs the named query with the extension's Id and the custom ID. SetCustomId treats any match
    ''' as a clash.
    ''' </summary>
    Private Shared Function NotUnique(ByVal extID As Integer, ByVal colID As String) As Boolean
        Return GetQuery("ExtensionColumn.NotUnique") _
            .SetInt32("ext", extID) _
            .SetAnsiString("col", colID) _
            .Exists()
    End Function
#End Region
End Class

End Namespace
