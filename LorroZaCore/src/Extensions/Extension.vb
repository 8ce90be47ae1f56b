' Models a user-defined extension table: a persisted record that owns a collection of
' ExtensionColumn objects and a matching SQL table in the [ext] schema, with an audit copy under
' [log_ext]. Persist, Delete and SetTableName keep the record and the SQL objects in step through
' ExtensionSQL. They act on the database only once the record has a nonzero Id. The table name
' falls back to Extension_<Id> when none is set, and GetNextIndex hands out increasing indexes
' under a lock.
Imports Sydatra.Data
Imports Sydatra.Core.Extensions

Namespace Extensions
<Audit.Auditable()>
Public Class Extension
  Inherits Sydatra.Data.Entities.ElementWithCustomId(Of Extension, Integer)

#Region "Members"

  Private _tableName As String
  ''' <summary>
  ''' Passes Me so the collection is tied to its owning extension.
  ''' </summary>
  Private _columns As New ExtensionColumnCollection(Me)

#End Region

#Region "Events"

  ''' <summary>
  ''' Shared, so one handler receives this event for every extension; Delete raises it before any
  ''' SQL object is dropped.
  ''' </summary>
  Public Shared Event PreDelete(ext As Extension)

#End Region

#Region "Properties"

  Default Public Overridable ReadOnly Property Column(ByVal id As Integer) As ExtensionColumn
    Get
      Return Columns(id)
    End Get
  End Property

  Default Public Overridable ReadOnly Property Column(ByVal customId As String) As ExtensionColumn
    Get
      Return Columns(customId)
    End Get
  End Property

  Public Overridable Property Columns As ExtensionColumnCollection
    Get
      Return _columns
    End Get
    Protected Set(value As ExtensionColumnCollection)
      _columns = value
    End Set
  End Property

  Public Overridable Property IsList As Boolean
    Get
      Return Me.IsListData
    End Get
    Set(value As Boolean)
      ' Id 0 means not yet persisted, so the flag may change freely until then; afterwards only
      ' assigning the current value is allowed.
      If Id <> 0 AndAlso value <> Me.IsListData Then
        Throw New NotSupportedException("IsList cannot be changed after the Extension is persisted!")
      End If
      Me.IsListData = value
    End Set
  End Property

  <Audit.Auditable()>
  Public Overridable Property TableName As String
    Get
      Return _tableName
    End Get
    Protected Set(value As String)
      _tableName = value
    End Set
  End Property

  Public Overridable ReadOnly Property UniqueColumns As IEnumerable(Of ExtensionColumn)
    Get
      ' Deferred query: it reads Columns again on each enumeration and sorts the unique ones by
      ' name.
      Return (From col In Columns Where col.IsUnique Order By col.Name)
    End Get
  End Property

  <Audit.Auditable()>
  Protected Overridable Property IsListData As Boolean

  <Audit.Auditable()>
  Protected Overridable Property NextIndex As Integer

#End Region

#Region "Constructors"

  Protected Sub New()
    Me.NextIndex = 0
  End Sub

  Public Sub New(ByVal name As String, Optional ByVal desc As String = Nothing)
    MyBase.New(name, desc)
    Me.NextIndex = 0
  End Sub

#End Region

#Region "Methods"

  Public Overridable Function Contains(ByVal columnName As String) As Boolean
    Return GetQuery("Extension.Contains").SetInt32("id", Me.Id).SetString("name", columnName).Count() > 0
  End Function

  Public Overrides Sub Delete()
    If Me.Id <> 0 Then

      ' From here on UpdateUniqueConstraints does nothing, so no constraint rebuild runs while the
      ' columns below are removed.
      _isDeleting = True

      'Raise PreDelete event
      RaiseEvent PreDelete(Me)

      'Drop unique constraint
      ExtensionSQL.DropUniqueConstraint(Me)

      ' Iterates a copy, so column deletions that change Columns do not break the loop.
      For Each col In Me.Columns.ToList()
        col.Delete()
      Next

      ' The table is dropped only after its unique constraint and columns are gone, and before the
      ' record itself is deleted.
      ExtensionSQL.DropTable(Me)

      'Delete record
      MyBase.Delete()
    End If
  End Sub

  Public Overrides Sub Persist()
    If Me.Id = 0 Then
      ' The base persist runs first so CreateTable sees the persisted Id, on which the default
      ' name Extension_<Id> depends; an already persisted extension is left untouched.
      MyBase.Persist()
      ExtensionSQL.CreateTable(Me)
    End If
  End Sub

  Public Overridable Function SetTableName(ByVal newName As String) As Boolean
    newName = newName.TrimOrNull()

    ' Compares effective names ignoring case. For example, with no TableName and Id 7,
    ' "extension_7" matches "Extension_7", so the method returns False and changes nothing.
    If String.Equals(GetBaseTableName(newName), GetBaseTableName(), StringComparison.OrdinalIgnoreCase) Then
      Return False
    End If

    'Rename the table in SQL (and views as well)
    If Me.Id <> 0 Then
      ExtensionSQL.RenameTable(Me, GetBaseTableName(newName))
    End If

    'Set name property
    Me.TableName = newName

    Return True
  End Function

  Public Overridable Function GetViewName() As String
    ' For example, TableName "Orders" gives "[ext].[Orders$]".
    Return GetFullTableName(GetBaseTableName() & "$", False)
  End Function

  Public Shared Function List(ByVal isList As Boolean) As IEnumerable(Of Extension)
    Return GetQuery("Extension.List").SetInt32("lst", If(isList, 1, 0)).List(Of Extension)()
  End Function

  Public Shared Function TableNameExists(ByVal name As String) As Boolean
    Return GetQuery("Extension.TableNameExists").SetString("name", name).Exists()
  End Function

#End Region

#Region "Friend Methods"

  ''' <summary>
  ''' Gets the next available index. Thread-safe.
  ''' </summary>
  Protected Friend Overridable Function GetNextIndex() As Integer
    Dim lockObj As Object = Me
    SyncLock lockObj
      Try
        ' Finally runs after the return value is taken, so with NextIndex 4 the caller gets 4 and
        ' NextIndex becomes 5.
        Return Me.NextIndex
      Finally
        Me.NextIndex += 1
      End Try
    End SyncLock
  End Function

#End Region

#Region "Private Methods"

  Public Overridable Function GetTableName(Optional ByVal audit As Boolean = False) As String
    Return GetFullTableName(GetBaseTableName(), audit)
  End Function

  Private Function GetBaseTableName() As String
    Return GetBaseTableName(Me.TableName)
  End Function

  Private Function GetBaseTableName(ByVal name As String) As String
    If String.IsNullOrWhiteSpace(name) Then
      Return "Extension_" & Me.Id
    End If
    Return name
  End Function

  Private Shared Function GetFullTableName(ByVal name As String, Optional ByVal audit As Boolean = False) As String
    If audit Then
      ' The audit copy lives in the log_ext schema, for example "[log_ext].[Orders]".
      Return "[log_ext].[" & name & "]"
    End If
    Return "[ext].[" & name & "]"
  End Function

#End Region

#Region "Friend Methods"

  Private _isDeleting As Boolean = False

  Protected Friend Overridable Sub UpdateUniqueConstraints()
    If Not _isDeleting Then
      ' Rebuilds the constraint by dropping and re-adding it, so it follows the current
      ' UniqueColumns.
      ExtensionSQL.DropUniqueConstraint(Me)
      ExtensionSQL.AddUniqueConstraint(Me)
    End If
  End Sub

#End Region

End Class
End Namespace
