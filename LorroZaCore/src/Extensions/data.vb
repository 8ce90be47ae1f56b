' Builds T-SQL on the current session to create, change and remove the data table of each
' extension and its audit twin, and to count how much data extension columns hold. It also
' persists search groups with their column items, and models selection lists whose value type may
' change only when the stored item values can be cast. In ExtensionSQL, each method assembles its
' statements in a StringBuilder and sends them through Execute to ExecuteNonQuery. That path logs
' the batch at debug level and wraps any failure in a DatabaseException. Column additions,
' changes, drops and renames touch the data table (GetTableName(False)) and the audit table
' (GetTableName(True)) in the same batch, so both keep matching column names.
Imports Sydatra.Data
Imports Sydatra.Data.SimpleColumn
Imports NHibernate
Imports LorroZa.Core.Messages
Imports LorroZa.Core.Notes

Namespace Extensions

#Region "Utility class for using the existing Session to execute SQL commands directly"

''' <summary>
''' Utility class for using the existing Session (created by the SessionManager) to execute SQL commands directly
''' </summary>
Public NotInheritable Class ExtensionSQL
    ''' <summary>
    ''' The bracketed names are pasted straight into DDL. ENTITY_ID is also the column the foreign
    ''' key references on [Entity].
    ''' </summary>
    Public Const ENTITY_ID As String = "[EntityID]"
    Public Const ROW_ID As String = "[RowID]"
    ''' <summary>
    ''' Used only by ExecuteNonQuery, both to decide whether to log and to choose which session call
    ''' runs the SQL.
    ''' </summary>
    Private Shared ReadOnly Log As Sydatra.Logging.ILog = Sydatra.Logging.LogManager.GetLogger(Of ExtensionSQL)()

    ''' <summary>
    ''' The name goes into the statement exactly as given, so the caller supplies any brackets or
    ''' schema.
    ''' </summary>
    Public Shared Sub DropView(ByVal name As String)
        ExecuteNonQuery(String.Format("DROP VIEW {0};", name))
    End Sub

    Public Shared Sub UpdateView(extID As Integer)
        ' The integer id is formatted straight into the EXEC call to the stored procedure.
        ExecuteNonQuery(String.Format("EXEC [dbo].[UpdateExtensionView] @extID={0};", extID))
    End Sub

    Public Shared Sub UpdateViews()
        ' Calls the stored procedure directly on the session, so it skips the debug logging and
        ' DatabaseException wrapping in ExecuteNonQuery.
        Sydatra.Data.CurrentSession.ExecuteNonQuery("[dbo].[UpdateExtensionViews]", False)
    End Sub


    Friend Shared Sub CreateTable(ByVal ext As Extension)
        ' The three constraint names below all include ext.Id, so tables of different extensions
        ' never share a constraint name.
        Dim tableName As String = ext.GetTableName(False)

        '- Constraints & Indexes
        Dim pkName As String = String.Format("[PK_Extension_{0}]", ext.Id)
        Dim fkName As String = String.Format("[FK_Extension_{0}_Entity]", ext.Id)
        Dim unqName As String = String.Format("[IX_Extension_{0}_Entity]", ext.Id)

        '- Main table
        Dim sql As New Text.StringBuilder
        sql.Append("CREATE TABLE ").Append(tableName).AppendLine(" (")
        ' ROW_ID is an identity and the clustered key. Several rows may therefore carry the same
        ' ENTITY_ID.
        sql.Append(ROW_ID).AppendLine(" INT IDENTITY(1, 1) NOT NULL,")
        sql.Append(ENTITY_ID).AppendLine(" INT NOT NULL,")
        sql.Append("[RowCreatedBy]").AppendLine(" NVARCHAR(50) NOT NULL,")
        sql.Append("[RowCreatedDate]").AppendLine(" DATETIME NOT NULL,")
        sql.Append("[RowChangedBy]").AppendLine(" NVARCHAR(50),")
        sql.Append("[RowChangedDate]").AppendLine(" DATETIME,")

        sql.Append("CONSTRAINT ").Append(pkName)
        sql.Append(" PRIMARY KEY CLUSTERED (").Append(ROW_ID).AppendLine("),")

        ' A non-list extension gets a UNIQUE constraint on the entity id, so it holds at most one
        ' row per entity. A list extension may hold many.
        If Not ext.IsList Then
            sql.Append("CONSTRAINT ").Append(unqName)
            sql.Append(" UNIQUE NONCLUSTERED (").Append(ENTITY_ID).AppendLine("),")
        End If

        sql.Append("CONSTRAINT ").Append(fkName)
        sql.Append(" FOREIGN KEY (").Append(ENTITY_ID).Append(")")
        sql.Append(" REFERENCES [Entity] (").Append(ENTITY_ID).AppendLine(")")

        sql.AppendLine(");")

        '- Pseudo-index for list extensions
        If ext.IsList Then
            ' For list extensions the same name becomes a plain non-unique index on the entity id.
            ' Lookups by entity stay indexed while repeated entity ids are still allowed.
            sql.Append("CREATE NONCLUSTERED INDEX ")
            sql.Append(unqName).Append(" ON ").Append(tableName)
            sql.Append(" (").Append(ENTITY_ID).AppendLine(");")
        End If

        '- Audit table
        sql.Append("CREATE TABLE ")
        ' The audit table repeats the row and entity ids and the four row-stamp columns as
        ' nullable copies. It adds its own bigint identity and an event code and date for each
        ' audit record.
        sql.Append(ext.GetTableName(True)).AppendLine(" (")
        sql.Append("[AuditId]").Append(" BIGINT IDENTITY(1, 1) ")
        sql.Append("CONSTRAINT ").Append(pkName)
        sql.AppendLine(" PRIMARY KEY CLUSTERED,")

        sql.Append("[AuditEvent]").AppendLine(" INT NOT NULL,")
        sql.Append("[AuditDate]").AppendLine(" DATETIME NOT NULL,")
        sql.Append(ROW_ID).AppendLine(" INT,")
        sql.Append(ENTITY_ID).AppendLine(" INT,")
        sql.Append("[RowCreatedBy]").AppendLine(" NVARCHAR(50),")
        sql.Append("[RowCreatedDate]").AppendLine(" DATETIME,")
        sql.Append("[RowChangedBy]").AppendLine(" NVARCHAR(50),")
        sql.Append("[RowChangedDate]").AppendLine(" DATETIME")

        sql.AppendLine(");")

        '- Done
        Execute(sql)
    End Sub

    Friend Shared Sub DropTable(ByVal ext As Extension)
        Dim sql As New Text.StringBuilder
        ' Both tables go in one batch; data table first, then audit table.
        sql.Append("DROP TABLE ").Append(ext.GetTableName(False))
        sql.AppendLine(";")

        sql.Append("DROP TABLE ").Append(ext.GetTableName(True))
        sql.AppendLine(";")

        Execute(sql)
    End Sub

    Friend Shared Sub RenameTable(ByVal ext As Extension, ByVal newName As String)
        Dim sql As New Text.StringBuilder
        sql.Append("EXEC sp_rename '")
        sql.Append(ext.GetTableName(False)).Append("', '")
        ' Doubling single quotes keeps the name a valid literal for sp_rename, e.g. O'Brien
        ' becomes O''Brien.
        sql.Append(Replace(newName, "'", "''")).AppendLine("';")

        sql.Append("EXEC sp_rename '")
        sql.Append(ext.GetTableName(True)).Append("', '")
        sql.Append(Replace(newName, "'", "''")).AppendLine("';")

        Execute(sql)
    End Sub

    Friend Shared Sub AddColumn(ByVal col As ExtensionColumn)
        Dim sql As New Text.StringBuilder

        Dim tableName As String = col.Extension.GetTableName(False)
        Dim columnName As String = col.GetColumnName
        ' GetColumnSQL supplies the type text, and the same text is used for both tables.
        Dim columnSQL As String = col.GetColumnSQL

        sql.Append("ALTER TABLE ").AppendLine(tableName)
        sql.Append("ADD ").Append(columnName).Append(" ").Append(columnSQL)
        sql.AppendLine(";")

        ' A foreign key is added to the data table only; the audit copy of the column stays
        ' unconstrained.
        If col.FK_ConstraintName IsNot Nothing Then
            sql.Append("ALTER TABLE ").AppendLine(tableName)
            sql.Append("ADD CONSTRAINT ").AppendLine(col.FK_ConstraintName)
            sql.Append("FOREIGN KEY (").Append(columnName)
            sql.Append(") REFERENCES ").Append(col.FK_TableName)
            sql.Append(" (").Append(col.FK_ColumnName).AppendLine(");")
        End If

        sql.Append("ALTER TABLE ").AppendLine(col.Extension.GetTableName(True))
        sql.Append("ADD ").Append(columnName).Append(" ").Append(columnSQL)
        sql.AppendLine(";")

        Execute(sql)
    End Sub

    ''' <summary>
    ''' Only the type definition is reapplied to both tables. Any foreign key added by AddColumn is
    ''' left as it was.
    ''' </summary>
    Friend Shared Sub AlterColumn(ByVal col As ExtensionColumn)
        '- Omit FK as a change in FK is not supported
        Dim sql As New Text.StringBuilder

        Dim columnName As String = col.GetColumnName
        Dim columnSQL As String = col.GetColumnSQL

        sql.Append("ALTER TABLE ").AppendLine(col.Extension.GetTableName(False))
        sql.Append("ALTER COLUMN ").Append(columnName).Append(" ").Append(columnSQL)
        sql.AppendLine(";")

        sql.Append("ALTER TABLE ").AppendLine(col.Extension.GetTableName(True))
        sql.Append("ALTER COLUMN ").Append(columnName).Append(" ").Append(columnSQL)
        sql.AppendLine(";")

        Execute(sql)
    End Sub

    Friend Shared Sub DropColumn(ByVal col As ExtensionColumn)
        Dim sql As New Text.StringBuilder

        Dim tableName As String = col.Extension.GetTableName(False)
        Dim columnName As String = col.GetColumnName

        ' The foreign key is dropped before its column because SQL Server refuses to drop a column
        ' that a constraint still references.
        If col.FK_ConstraintName IsNot Nothing Then
            sql.Append("ALTER TABLE ").AppendLine(tableName)
            sql.Append("DROP CONSTRAINT ").Append(col.FK_ConstraintName)
            sql.AppendLine(";")
        End If

        sql.Append("ALTER TABLE ").AppendLine(tableName)
        sql.Append("DROP COLUMN ").Append(columnName).AppendLine(";")

        sql.Append("ALTER TABLE ").AppendLine(col.Extension.GetTableName(True))
        sql.Append("DROP COLUMN ").Append(columnName).AppendLine(";")

        Execute(sql)
    End Sub

    Friend Shared Sub RenameColumn(ByVal col As ExtensionColumn, ByVal newName As String)
        Dim sql As New Text.StringBuilder

        Dim columnName As String = col.GetColumnName

        ' sp_rename takes 'table.column' as the first argument and 'COLUMN' as the object type.
        ' The new name is quote-escaped as in RenameTable.
        sql.Append("EXEC sp_rename '")
        sql.Append(col.Extension.GetTableName(False)).Append(".")
        sql.Append(columnName).Append("', '").Append(Replace(newName, "'", "''"))
        sql.AppendLine("', 'COLUMN';")

        sql.Append("EXEC sp_rename '")
        sql.Append(col.Extension.GetTableName(True)).Append(".")
        sql.Append(columnName).Append("', '").Append(Replace(newName, "'", "''"))
        sql.AppendLine("', 'COLUMN';")

        Execute(sql)
    End Sub

    Friend Shared Sub AddUniqueConstraint(ByVal ext As Extension)
        ' Applies only to list extensions that have at least one column marked IsUnique. Otherwise
        ' nothing is executed.
        If ext.IsList Then
            Dim columns As IEnumerable(Of String) = From col As ExtensionColumn In ext.Columns _
                                                    Where col.IsUnique Select col.GetColumnName

            If columns.Any Then
                Dim sql As New Text.StringBuilder

                Dim tableName As String = ext.GetTableName(False)
                ' This name has no "_Entity" suffix, so it never clashes with the entity index or
                ' constraint created by CreateTable.
                Dim unqName As String = GetUniqueIndexName(ext)
                sql.Append("ALTER TABLE ").AppendLine(tableName)
                sql.Append("ADD CONSTRAINT [").Append(unqName)
                sql.AppendLine("] UNIQUE NONCLUSTERED")

                ' The entity id comes first, making the chosen columns unique within each entity.
                ' For unique columns A and B the key is ( [EntityID], A, B ).
                sql.Append("( ").Append(ENTITY_ID)
                For Each colName As String In columns
                    sql.Append(", ").Append(colName)
                Next
                sql.AppendLine(" );")

                Execute(sql)
            End If
        End If
    End Sub

    Friend Shared Sub DropUniqueConstraint(ByVal ext As Extension)
        If ext.IsList Then
            Dim sql As New Text.StringBuilder

            Dim tableName As String = ext.GetTableName(False)
            Dim unqName As String = GetUniqueIndexName(ext)

            ' The IF EXISTS check on sys.indexes makes the drop a no-op when the constraint was
            ' never created.
            sql.AppendLine("IF EXISTS (SELECT * FROM sys.indexes WHERE object_id =")
            sql.Append("OBJECT_ID('").Append(tableName).Append("') AND name = '")
            sql.Append(unqName).AppendLine("')")

            sql.Append("ALTER TABLE ").AppendLine(tableName)
            sql.Append("DROP CONSTRAINT [").Append(unqName).AppendLine("];")

            Execute(sql)
        End If
    End Sub


#Region "Utils"

    Private Shared Sub Execute(ByVal sql As Text.StringBuilder)
        ' Every DDL batch in this class ends up here as one string.
        ExecuteNonQuery(sql.ToString())
    End Sub

    Private Shared Sub ExecuteNonQuery(ByVal sql As String)
        If Log.IsDebugEnabled Then
            ' The full batch is logged on its own line before it runs, so a failing statement can
            ' be read from the log.
            Log.DebugFormat("SQL = [{0}{1}]", vbCrLf, sql)
        End If

        Try
            If Log.IsDebugEnabled Then
                ' At debug level the batch runs through CreateSQLQuery(...).Execute(); otherwise
                ' it goes through the session's ExecuteNonQuery.
                Sydatra.Data.CurrentSession.CreateSQLQuery(sql, False).Execute()
            Else
                Sydatra.Data.CurrentSession.ExecuteNonQuery(sql, True)
            End If
        Catch ex As Exception
            ' Any failure is rethrown as a DatabaseException carrying the original exception and a
            ' fixed message.
            Throw New Sydatra.Data.DatabaseException(ex, "Extension operation failed!")
        End Try
    End Sub

    ''' <summary>
    ''' Must give the same name in AddUniqueConstraint and DropUniqueConstraint so the drop finds
    ''' what the add created.
    ''' </summary>
    Private Shared Function GetUniqueIndexName(ByVal ext As Extension) As String
        Return "IX_Extension_" & ext.Id
    End Function

#End Region

End Class

#End Region

#Region "Data usage classes"

Public Module ExtensionUsage
    Public Function GetDataUsage(ByVal ext As Extension) As IEnumerable(Of DataUsage)
        Dim list As IEnumerable(Of DataUsage)

        ' An extension with no columns returns an empty list without touching the database.
        If ext.Columns.Count = 0 Then
            '- N/A
            list = New List(Of DataUsage)
        Else
            '- Copy table names
            Dim dataTable As String = ext.GetTableName(False)
            Dim auditTable As String = ext.GetTableName(True)

            '- Build the query
            Dim sql As New Text.StringBuilder

            ' Each column adds one SELECT returning a single row, and the SELECTs are joined with
            ' UNION. With three columns the query returns three rows.
            For Each col As ExtensionColumn In ext.Columns
                Dim colName As String = col.GetColumnName

                If sql.Length > 0 Then
                    sql.AppendLine("UNION")
                End If

                '- Column ID and Name
                sql.Append("SELECT ").Append(col.Id).Append(" AS [ColumnID], ")
                ' The column's display name is bound as the parameter :nX, X being ColumnIndex,
                ' rather than pasted into the SQL. The loop after the query fills these parameters
                ' in.
                sql.Append(":n").Append(col.ColumnIndex).AppendLine(" AS [ColumnName],")

                '- Data count
                sql.Append("(SELECT COUNT_BIG(").Append(colName)
                ' COUNT_BIG over a column counts only its non-null values, so DataCount is the
                ' number of rows that actually hold a value.
                sql.Append(") FROM ").Append(dataTable).AppendLine(") AS [DataCount],")

                '- Audit count
                sql.Append("(SELECT COUNT_BIG(").Append(colName)
                sql.Append(") FROM ").Append(auditTable).AppendLine(") AS [AuditCount]")
            Next

            '- Execute the query
            Dim q As NHibernate.ISQLQuery = Sydatra.Data.CurrentSession.CreateSQLQuery(sql.ToString(), False)

            For Each col As ExtensionColumn In ext.Columns
                ' The parameter names must match the :n placeholders built above, so both loops
                ' key on ColumnIndex.
                q.SetString("n" & col.ColumnIndex, col.Name)
            Next

            ' The result aliases ColumnID, ColumnName, DataCount and AuditCount match the property
            ' names of DataUsage.
            list = q.TransList(Of DataUsage)
        End If

        Return list
    End Function

    Public Function HasData(ByVal ext As Extension) As Boolean
        ' With no columns there is nothing to count, so the result is False without a query.
        If ext.Columns.Count = 0 Then
            Return False
        Else
            Dim sql As New Text.StringBuilder

            ' The leading 0 lets every column append the same " + COUNT_BIG(...)" term. For two
            ' columns holding 3 and 0 non-null values the sum is 0+3+0 = 3.
            sql.AppendLine("SELECT 0")
            For Each col As ExtensionColumn In ext.Columns
                sql.Append(" + COUNT_BIG(").Append(col.GetColumnName()).AppendLine(")")
            Next
            sql.Append("FROM ").AppendLine(ext.GetTableName(False))

            ' The summed count of non-null values is compared with zero, so rows whose extension
            ' columns are all null do not count as data.
            Return (Sydatra.Data.CurrentSession.CreateSQLQuery(sql.ToString, False).Count > 0)
        End If
    End Function

    Public Function HasAuditData(ByVal ext As Extension) As Boolean
        If ext.Columns.Count = 0 Then
            Return False
        Else
            Dim sql As New Text.StringBuilder

            ' Counts every audit row, whatever its column values. The column check above still
            ' returns False for an extension without columns.
            sql.AppendLine("SELECT COUNT_BIG(*)")
            sql.Append("FROM ").AppendLine(ext.GetTableName(True))

            Return (Sydatra.Data.CurrentSession.CreateSQLQuery(sql.ToString, False).Count > 0)
        End If
    End Function
End Module

''' <summary>
''' One row of GetDataUsage: a column's id and name with its non-null counts in the data and audit
''' tables.
''' </summary>
Public NotInheritable Class DataUsage
    Public Property ColumnID As Integer
    Public Property ColumnName As String
    Public Property DataCount As Long
    Public Property AuditCount As Long
End Class

#End Region

#Region "Search Groups"

Public Class SearchGroup
    Inherits Sydatra.Data.Entities.AuditInfoBase(Of SearchGroup, Guid)

    ''' <summary>
    ''' Either target id may be null; Convert sets each one only when the query returned a value.
    ''' </summary>
    Public Overridable Property EntTypeID As Integer?
    Public Overridable Property DocTypeID As Integer?
    Public Overridable Property Name As String

    Public Overrides Sub Delete()
        ' Items are deleted by group id before the group itself, so no item is left pointing at a
        ' removed group.
        SearchGroupItem.DeleteByGroup(Id)
        MyBase.Delete()
    End Sub


    Public Shared Sub DeleteByDocType(ByVal docType As Files.DocumentType)
        ' Loads every group of the document type and deletes each one through Delete, so their
        ' items go first.
        For Each g As SearchGroup In GetQuery("SearchGroup.ListByDocType").SetInt32("id", docType.Id).List(Of SearchGroup)
            g.Delete()
        Next
    End Sub

    Public Shared Sub DeleteByEntType(ByVal entType As EntityType)
        For Each g As SearchGroup In GetQuery("SearchGroup.ListByEntType").SetInt32("id", entType.Id).List(Of SearchGroup)
            g.Delete()
        Next
    End Sub

    Public Shared Function ListByColIDs(ByVal colIDs As IEnumerable(Of Integer)) As List(Of SearchGroup)
        ' All ids are bound at once as the list parameter :ids of the named query.
        Dim q As NHibernate.IQuery = GetQuery("SearchGroup.ListByColIDs").SetParameterList("ids", colIDs)
        Return Convert(q)
    End Function

    Public Shared Function ListByExtID(ByVal extID As Integer) As IList(Of SearchGroup)
        Dim q As NHibernate.IQuery = GetQuery("SearchGroup.ListByExtID").SetInt32("id", extID)
        Return Convert(q)
    End Function

    Public Shared Function ListByListID(ByVal listID As Integer) As IList(Of SearchGroup)
        ' Besides the list id, the named query receives the fixed type name
        ' "MultiSelectListColumn" as its :type parameter.
        Dim q As NHibernate.IQuery = GetQuery("SearchGroup.ListByListID").SetInt32("id", listID).SetString("type", "MultiSelectListColumn")
        Return Convert(q)
    End Function

    Public Shared Overloads Function Load(ByVal id As Guid) As SearchGroup
        ' Loads through the current session by Guid instead of the base class lookup.
        Return Sydatra.Data.CurrentSession.Load(Of SearchGroup)(id)
    End Function


    ''' <summary>
    ''' Builds new SearchGroup objects from raw result rows instead of loading entities. The
    ''' returned groups carry only their two target ids, and Name is left unset.
    ''' </summary>
    Private Shared Function Convert(ByVal q As NHibernate.IQuery) As List(Of SearchGroup)
        Dim groups As New List(Of SearchGroup)

        '- Fetch all records
        For Each ids() As Object In q.List(Of Object())
            Dim grp As New SearchGroup

            '- Add targets
            If ids(0) IsNot Nothing Then
                ' Column 0 of each row holds the document type id and column 1 the entity type id.
                ' A null leaves the matching property as Nothing.
                grp.DocTypeID = CInt(ids(0))
            End If
            If ids(1) IsNot Nothing Then
                grp.EntTypeID = CInt(ids(1))
            End If

            groups.Add(grp)
        Next

        Return groups
    End Function
End Class

Public Class SearchGroupItem
    Inherits Sydatra.Data.Entities.AuditInfoBase(Of SearchGroupItem, Guid)

    Public Overridable Property GroupID As Guid
    Public Overridable Property ColumnID As Integer

    ''' <summary>
    ''' The parameterless constructor is protected, so outside code must create items with a group
    ''' and column.
    ''' </summary>
    Protected Sub New()

    End Sub

    Public Sub New(ByVal groupID As Guid, ByVal columnID As Integer)
        Me.GroupID = groupID
        Me.ColumnID = columnID
    End Sub


    Public Shared Sub DeleteByColumn(ByVal col As ExtensionColumn)
        ' Removes in bulk every item that refers to the column's id, without loading the items.
        GetQuery("SearchGroupItem.DeleteByColumn").SetInt32("id", col.Id).Execute()
    End Sub

    Public Shared Sub DeleteByExtension(ByVal ext As Extension)
        GetQuery("SearchGroupItem.DeleteByExtension").SetInt32("id", ext.Id).Execute()
    End Sub

    Friend Shared Sub DeleteByGroup(ByVal groupID As Guid)
        ' Friend so that SearchGroup.Delete can clear a group's items before the group is removed.
        GetQuery("SearchGroupItem.DeleteByGroup").SetGuid("id", groupID).Execute()
    End Sub


    Public Shared Function GetColumnIDs(ByVal groupID As Guid) As HashSet(Of Integer)
        Dim ids As IEnumerable(Of Integer) = GetQuery("SearchGroupItem.GetColumnIDs").SetGuid("id", groupID).List(Of Integer)
        ' The HashSet drops duplicate column ids and gives fast membership checks.
        Return New HashSet(Of Integer)(ids)
    End Function
End Class

#End Region

#Region "Selection List"

<Global.Sydatra.Data.Audit.Auditable()>
Public Class SelectionList
    Inherits Sydatra.Data.Entities.ElementWithCustomId(Of SelectionList, Integer)

    ''' <summary>
    ''' A new list defaults to the String type; size and scale start at 0.
    ''' </summary>
    Private _dataType As SelectionListDataType = SelectionListDataType.String
    Private _dataSize As Integer
    Private _dataScale As Integer
    ''' <summary>
    ''' The item collection is created with this list as its owner.
    ''' </summary>
    Private _items As SelectionListItemCollection = New SelectionListItemCollection(Me)

    <Global.Sydatra.Data.Audit.Auditable()>
    Public Overridable Property DataType As SelectionListDataType
        Get
            Return Me._dataType
        End Get
        Protected Set(ByVal value As SelectionListDataType)
            Me._dataType = value
        End Set
    End Property

    <Global.Sydatra.Data.Audit.Auditable()>
    Public Overridable Property DataSize As Integer
        Get
            Return Me._dataSize
        End Get
        Protected Set(ByVal value As Integer)
            Me._dataSize = value
        End Set
    End Property

    <Global.Sydatra.Data.Audit.Auditable()>
    Public Overridable Property DataScale As Integer
        Get
            Return Me._dataScale
        End Get
        Protected Set(ByVal value As Integer)
            Me._dataScale = value
        End Set
    End Property


    Public Overridable Property Items As SelectionListItemCollection
        Get
            Return Me._items
        End Get
        Protected Set(ByVal value As SelectionListItemCollection)
            Me._items = value
        End Set
    End Property

    ''' <summary>
    ''' Number of bytes needed to hold one bit for each index issued so far, rounded up, with a
    ''' minimum of 1. NextIndex 9 gives 9\8 = 1 plus 1 = 2 bytes; NextIndex 16 gives 2; 0 gives 1.
    ''' </summary>
    Public Overridable ReadOnly Property BinarySize As Integer
        Get
            Dim size As Integer = 1
            Dim count As Integer = NextIndex
            If count > 0 Then
                size = count \ 8 + If(count Mod 8 = 0, 0, 1)
            End If

            Return size
        End Get
    End Property

    <Global.Sydatra.Data.Audit.Auditable()>
    Protected Overridable Property NextIndex As Integer = 0

    Protected Sub New()

    End Sub

    Public Sub New(ByVal dataType As SelectionListDataType, ByVal name As String, Optional ByVal desc As String = Nothing)
        MyBase.New(name, desc)

        Me.DataType = dataType
    End Sub


    ''' <summary>
    ''' Sets type, size and scale without checking existing items; IsAlterableTo performs that
    ''' check. Omitted size and scale become 0.
    ''' </summary>
    Public Overridable Sub Alter(ByVal type As SelectionListDataType, Optional ByVal size As Integer = Nothing, Optional ByVal scale As Integer = Nothing)
        Me.DataType = type
        Me.DataSize = size
        Me.DataScale = scale
    End Sub

    Public Overridable Function InUse() As Boolean
        ' True when at least one list column refers to this list, based on the count from the
        ' named query.
        Return InUseCount() > 0
    End Function

    Public Overridable Function InUseCount() As Long
        Return GetQuery("ListColumn.Count").SetInt32("id", Id).Count()
    End Function

    Public Overridable Function InUseList() As IList(Of ListColumn)
        Return GetQuery("ListColumn.InUseList").SetInt32("id", Id).List(Of ListColumn)
    End Function

    Public Overridable Function IsAlterableTo(ByVal type As SelectionListDataType, Optional ByVal size As Integer = Nothing, Optional ByVal scale As Integer = Nothing) As Boolean
        ' The public overload always runs in the non-throwing mode, so a failed cast yields False
        ' rather than an exception.
        Return Me.IsAlterableTo(type, size, scale, True)
    End Function

    Public Shared Function [List]() As IList(Of SelectionList)
        Return GetQuery("SelectionList.List").List(Of SelectionList)
    End Function

    Public Shared Function ListExtIDs(ByVal listID As Integer) As IEnumerable(Of Integer)
        ' Ids of the extensions that use the list, from a named query keyed by the list id.
        Return GetQuery("SelectionList.ListExtIDs").SetInt32("id", listID).List(Of Integer)
    End Function


    Protected Overridable Function GetColumnSQL() As String
        ' Type text for the list's current settings, used by IsAlterableTo to detect an unchanged
        ' type.
        Return GetColumnSQL(Me.DataType, Me.DataSize, Me.DataScale)
    End Function


    ''' <summary>
    '''  Creates and returns the next unique index value for a Selection List item.
    ''' </summary>
    ''' <remarks>
    ''' Must be called inside the <c>Sydatra.Entities.SelectionListItem()</c> constructor
    ''' to prevent access outside the <c>Sydatra.Data.SaveEventListener.ProcessNewItem()</c>
    ''' transaction.
    ''' </remarks>
    Protected Friend Overridable Function GetNextIndex() As Integer
        ' The lock makes the read and the increment one step for this list instance, so two
        ' callers in the process never receive the same index.
        SyncLock Me
            Dim value As Integer = Me.NextIndex
            Me.NextIndex += 1

            ' Returns the value before the increment, so the first item gets 0 and BinarySize
            ' grows as indices are issued.
            Return value
        End SyncLock
    End Function

    Private Function IsAlterableTo(ByVal type As SelectionListDataType, ByVal size As Integer, ByVal scale As Integer, ByVal safe As Boolean) As Boolean
        ' An empty list can take any type, and a change to String is accepted without checking the
        ' values.
        If Items.Count = 0 Then
            Return True
        ElseIf type = SelectionListDataType.String Then
            Return True
        Else
            Dim sql_new_column As String = GetColumnSQL(type, size, scale)

            '- Prevent mutation of the data column
            If sql_new_column.Equals(GetColumnSQL()) Then
                Return True
            End If

            '- Check if the cast is possible
            Dim sql As New Text.StringBuilder
            ' Casts every stored value of this list's items to the new type. One value that fails
            ' the cast makes the whole query fail.
            sql.Append("SELECT CAST(Value AS ")
            sql.Append(sql_new_column)
            sql.AppendLine(") AS [Value]")
            sql.AppendLine("FROM [Selection_List_Item]")
            sql.AppendLine("WHERE ListId = :id")

            ' The test query runs in a separately opened session that Using disposes, keeping the
            ' check out of the current session.
            Using s As NHibernate.ISession = Sydatra.Data.SessionManager.OpenSession
                Try
                    Dim q As NHibernate.ISQLQuery = s.CreateSQLQuery(sql.ToString)
                    q.SetInt32("id", Id)

                    ' The rows are fetched only to force the casts to run; the results are thrown
                    ' away.
                    q.List(Of Object)()
                Catch ex As Exception
                    '- Exit when it fails
                    If safe Then
                        Return False
                    Else
                        ' In the throwing mode, the target type text goes into the error message.
                        Throw New Sydatra.Data.DatabaseException(ex, "Failed to convert existing values to {0}!", sql_new_column)
                    End If
                End Try
            End Using

            '- Type check successful!
            Return True
        End If
    End Function

    Private Shared Function GetColumnSQL(ByVal type As SelectionListDataType, Optional ByVal size As Integer = Nothing, Optional ByVal scale As Integer = Nothing) As String
        Select Case type
            Case SelectionListDataType.Date : Return "DATETIME"
            ' Decimal is the only type that uses size and scale, as precision and scale. For
            ' example, size 10 and scale 2 give DECIMAL(10,2).
            Case SelectionListDataType.Decimal : Return String.Format("DECIMAL({0},{1})", size, scale)
            Case SelectionListDataType.Int32 : Return "INT"
            Case SelectionListDataType.Int64 : Return "BIGINT"
            ' String always maps to NVARCHAR(250), whatever size is passed.
            Case SelectionListDataType.String : Return String.Format("NVARCHAR({0})", 250)
            ' Any other enum value raises NotSupportedException. That exception is not caught in
            ' the first branches of IsAlterableTo.
            Case Else : Throw New NotSupportedException
        End Select
    End Function
End Class


#End Region
End Namespace
