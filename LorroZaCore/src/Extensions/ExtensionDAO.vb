' Reads and writes one row of an extension table for an entity through raw SQL on the current
' NHibernate session. Loaded values are kept in RowData and pending edits in RowMods until Flush.
' The constructor loads the row through SelectRow, and SetObject and GetObject convert values
' through the cached column metadata. Flush picks InsertRow or UpdateRow, then merges RowMods into
' RowData and clears them. Inserts, updates and deletes write an audit row when the audit engine
' is enabled. For single-row extensions, a shared reference-counted lock per extension and entity
' serialises the check-then-insert, so concurrent flushes of the same entity update the row rather
' than insert it twice.
Imports System.Text

Imports Sydatra.Data
Imports Sydatra.Data.Audit
Imports Sydatra.Core
Imports Sydatra.Core.Security

Imports NHibernate


Namespace Extensions

    '-------------------------------------------------------------------------------
    Public NotInheritable Class ExtensionDAO

        '-------------------------------------------------------------------------------
        Private _entID As Integer
        Private _rowID As Integer
        Private _changedBy As String
        Private _changedDate As Date?
        Private _createdBy As String
        Private _createdDate As Date?

        Public Property EntityID As Integer
            Get
                Return Me._entID
            End Get
            Private Set(value As Integer)
                Me._entID = value
            End Set
        End Property
        ''' <summary>
        ''' Zero (Nothing) means no row is known yet, so Flush inserts and then stores the identity
        ''' returned by SCOPE_IDENTITY here.
        ''' </summary>
        Public Property RowID As Integer
            Get
                Return Me._rowID
            End Get
            Private Set(value As Integer)
                Me._rowID = value
            End Set
        End Property
        Public Property ChangedBy As String
            Get
                Return Me._changedBy
            End Get
            Private Set(value As String)
                Me._changedBy = value
            End Set
        End Property
        ''' <summary>
        ''' Stays Nothing until a loaded row carries change information or UpdateRow or DeleteRow
        ''' sets it; AuditRow writes the change columns only when it has a value.
        ''' </summary>
        Public Property ChangedDate As Date?
            Get
                Return Me._changedDate
            End Get
            Private Set(value As Date?)
                Me._changedDate = value
            End Set
        End Property
        Public Property CreatedBy As String
            Get
                Return Me._createdBy
            End Get
            Private Set(value As String)
                Me._createdBy = value
            End Set
        End Property
        Public Property CreatedDate As Date?
            Get
                Return Me._createdDate
            End Get
            Private Set(value As Date?)
                Me._createdDate = value
            End Set
        End Property

        '-------------------------------------------------------------------------------
        Private ReadOnly Target As Extension
        ''' <summary>
        ''' Column values as last read from or written to the database, keyed by column ID;
        ''' SetObject compares new values against these.
        ''' </summary>
        Private ReadOnly RowData As New Dictionary(Of Integer, Object)()
        ''' <summary>
        ''' Pending values keyed by column ID that differ from RowData; InsertRow and UpdateRow
        ''' write only these columns.
        ''' </summary>
        Private ReadOnly RowMods As New Dictionary(Of Integer, Object)()

        ''' <summary>
        ''' Set by DeleteRow only when a row was actually removed; Flush refuses to run once it is
        ''' True.
        ''' </summary>
        Private IsDeleted As Boolean = False

        '-------------------------------------------------------------------------------
        Public Sub New(target As Extension, entityID As Integer, Optional rowID As Integer = Nothing)
            '-------------------------------------------------------------------------------
            ' Setup Target and IDs
            '-------------------------------------------------------------------------------
            Me.Target = target
            Me.EntityID = entityID
            ' Is this data a list? In other words, does it allow multiple rows?
            If target.IsList Then
                ' List extensions identify a row by RowID; a zero rowID leaves the instance empty,
                ' so the first Flush inserts a new row.
                Me.RowID = rowID
                ' The Integer is read as a Boolean, so any nonzero rowID triggers the load.
                If rowID Then Me.SelectRow()
            Else
                ' Single-row extensions ignore rowID and find their row by EntityID alone in
                ' SelectRow; a zero entityID skips loading.
                Me.RowID = Nothing
                If entityID Then Me.SelectRow()
            End If
        End Sub
        '-------------------------------------------------------------------------------
        Public Shared Sub Delete(ext As Extension, entID As Integer, Optional rowID As Integer = Nothing)
            '-------------------------------------------------------------------------------
            Dim DAO As New ExtensionDAO(ext, entID, rowID)
            ' The constructor has already run SelectRow, so when a single-row extension's row was
            ' found, RowID holds it before the DELETE runs.
            DAO.DeleteRow()
        End Sub
        ''' <summary>
        ''' Returns the RowIDs stored for one entity in ascending order; each can be passed as rowID
        ''' to the constructor of a list extension DAO.
        ''' </summary>
        Public Shared Function ListRowIDs(ext As Extension, entID As Integer) As IList(Of Integer)
            '------------------------------------------------------------------------------
            Dim sb As New StringBuilder
            ' Select statement
            sb.Append("SELECT ").AppendLine("[RowID]")
            sb.Append("FROM ").AppendLine(ext.GetTableName(False))
            sb.Append("WHERE ").Append("[EntityID]").AppendLine(" = :ent")
            sb.Append("ORDER BY ").Append("[RowID]")

            ' Execute
            Dim q As ISQLQuery = CurrentSession.CreateSQLQuery(sb.ToString(), False)
            q.SetInt32("ent", entID)
            Return q.List(Of Integer)()
        End Function
        ''' <summary>
        ''' Runs the PurgeExtensionData stored procedure for the entity with the current user name
        ''' and whether auditing is on; nothing runs when ent is Nothing or its Id is zero.
        ''' </summary>
        Public Shared Sub PurgeData(ent As EntityBase)
            '-------------------------------------------------------------------------------
            If ent IsNot Nothing AndAlso ent.Id Then
                Dim sb As New StringBuilder
                sb.Append("EXEC [dbo].[PurgeExtensionData] ")
                sb.Append("@entID=:id, ")
                sb.Append("@changedBy=:usr, ")
                sb.Append("@audit=:audit")

                Dim q As ISQLQuery = CurrentSession.CreateSQLQuery(sb.ToString(), False)
                q.SetInt32("id", ent.Id)
                q.SetString("usr", CurrentUser.GetName())
                q.SetBoolean("audit", AuditEngine.IsEnabled)

                q.Execute()
            End If
        End Sub
        '-------------------------------------------------------------------------------
        Public Sub Flush()
            '-------------------------------------------------------------------------------
            ' First do some basic checks.
            If Me.IsDeleted Then
                Throw New InvalidOperationException("Cannot call Flush after Delete!")
            ElseIf Me.RowMods.Count > 0 Then

                ' Is this a single-row instance that hasn't been inserted yet?
                If Me.RowID = Nothing AndAlso Not Me.Target.IsList Then
                    ' MULTI-THREADED WARNING:
                    ' This condition is reached typically during bulk extension saves.
                    ' The instance being checked must be locked while
                    ' it is being checked AND inserted (or updated).
                    Try
                        ' Every DAO for the same extension and entity receives the same lock
                        ' object, so only one of them at a time can check for and insert the
                        ' single row.
                        Dim locker As Object = Me.AcquireLock()
                        SyncLock locker

                            ' Perform actions inside lock.
                            Me.PreFlush()
                            ' PreFlush may have found a row that another instance wrote after this
                            ' one was constructed; RowID is then set and the pending values become
                            ' an update instead of a second insert.
                            If Me.RowID = Nothing Then
                                Me.InsertRow()
                            Else
                                Me.UpdateRow()
                            End If

                        End SyncLock
                    Finally
                        ' Runs even when the write throws, so the per-key count drops and the lock
                        ' entry is removed once no flush uses it.
                        Me.ReleaseLock()
                    End Try
                ElseIf Me.RowID = Nothing Then
                    ' List rows, and single rows whose RowID is already known, are written without
                    ' the lock.
                    Me.InsertRow()
                Else
                    Me.UpdateRow()
                End If

                ' The written values become the new baseline, so later SetObject calls compare
                ' against what is now stored.
                For Each kvp In Me.RowMods
                    Me.RowData(kvp.Key) = kvp.Value
                Next

                ' Clear all mods now that we have sent an update.
                Me.RowMods.Clear()
            End If
        End Sub
        ''' <summary>
        ''' Reads a column value, preferring a pending modification unless old is True, and lets the
        ''' column convert it to its exported form.
        ''' </summary>
        Public Function GetObject(colID As Integer, Optional old As Boolean = Nothing) As Object
            '-------------------------------------------------------------------------------
            ' Retrieve the relevant column type for custom handling.
            Dim col As Cache.Column = Me.GetTable().GetColumn(colID)
            ' Export columns are unique and therefore may need assistance when exporting to the DAO.
            Return col.ExportObject(Me.GetData(col.ID, old))
        End Function
        ''' <summary>
        ''' Comparison is against the loaded value, not against earlier edits: with a loaded value
        ''' of 5, setting 7 records a modification, and setting 5 again removes it, so HasChanges
        ''' returns False and Flush writes nothing.
        ''' </summary>
        Public Sub SetObject(colID As Integer, obj As Object)
            '-------------------------------------------------------------------------------
            ' Retrieve the relevant column type for custom handling.
            Dim col As Cache.Column = Me.GetTable().GetColumn(colID)
            ' Import columns are unique and therefore may need assistance when importing from the DAO.
            obj = col.ImportObject(obj)

            ' Check if value is different than the original data.
            Dim origData As Object = Nothing
            ' A column absent from RowData compares as Nothing, for example on a row not yet
            ' inserted.
            Me.RowData.TryGetValue(col.ID, origData)
            If col.IsEqual(obj, origData) Then
                '-------------------------------------------------------------------------------
                ' Identical to current value.
                '-------------------------------------------------------------------------------
                ' Remove any modification that may exist.
                Me.RowMods.Remove(col.ID)
            Else
                '-------------------------------------------------------------------------------
                ' Different than current value.
                '-------------------------------------------------------------------------------
                Me.RowMods(col.ID) = obj
            End If
        End Sub

        ''' <summary>
        ''' True only while a pending modification exists for the column, even if that modification
        ''' is Nothing.
        ''' </summary>
        Public Function HasChanged(colID As Integer) As Boolean

            Return Me.HasMods(colID)

        End Function

        ''' <summary>
        ''' Flush sends SQL only when this is True.
        ''' </summary>
        Public Function HasChanges() As Boolean

            Return Me.RowMods.Count > 0

        End Function
        ''' <summary>
        ''' Returns False when no modification was pending for the column; the loaded value in
        ''' RowData is not touched.
        ''' </summary>
        Public Function UndoChanges(colID As Integer) As Boolean
            '-------------------------------------------------------------------------------
            ' DAO
            '-------------------------------------------------------------------------------
            Return Me.RowMods.Remove(colID)
        End Function
        ' Helper Methods
        '-------------------------------------------------------------------------------
        Private Sub SelectRow()
            '-------------------------------------------------------------------------------
            Dim sb As New StringBuilder
            Dim tbl As Cache.Table = Me.GetTable()

            ' Select statement
            sb.Append("SELECT TOP 1 ")
            sb.Append("[RowID]").Append(", ")
            sb.Append("[RowCreatedBy]").Append(", ")
            sb.Append("[RowCreatedDate]").Append(", ")
            sb.Append("[RowChangedBy]").Append(", ")
            sb.Append("[RowChangedDate]")
            ' Table columns follow the five fixed fields in tbl.Columns order, and the result loop
            ' below relies on that same order starting at index 5.
            For Each c In tbl.Columns
                sb.Append(", ").Append(c.DatabaseName)
            Next
            sb.AppendLine()

            sb.Append("FROM ").AppendLine(tbl.DatabaseName)
            sb.Append("WHERE ").Append("[EntityID]").Append(" = :ent")
            ' Single-row extensions have RowID zero here, so only EntityID filters and TOP 1 takes
            ' the first matching row.
            If Me.RowID <> Nothing Then
                sb.Append(" AND ").Append("[RowID]").Append(" = :row")
            End If

            ' Execute
            Dim q As ISQLQuery = CurrentSession.CreateSQLQuery(sb.ToString(), False)

            q.SetInt32("ent", Me.EntityID)
            If Me.RowID <> Nothing Then q.SetInt32("row", Me.RowID)
            Try
                ' Result yields Nothing when no row matches, leaving every field and RowData
                ' unchanged.
                Dim obj() As Object = q.Result(Of Object())()
                ' Parse object results.
                If obj IsNot Nothing Then
                    Me.RowID = obj(0)
                    Me.CreatedBy = DirectCast(obj(1), String)
                    Me.CreatedDate = DirectCast(obj(2), Date)
                    ' Handle Change Information - nullable
                    If obj(4) IsNot Nothing Then
                        ' The change columns stay NULL on a row that was never updated; when
                        ' obj(4) is Nothing, ChangedBy and ChangedDate keep their current values.
                        Me.ChangedBy = DirectCast(obj(3), String)
                        Me.ChangedDate = DirectCast(obj(4), Date)
                    End If

                    Dim i As Integer = 5
                    For Each c In tbl.Columns
                        ' Values are stored as the query returns them, without the column's import
                        ' conversion.
                        Me.RowData(c.ID) = obj(i)
                        i += 1
                    Next
                End If
            Catch ex As Exception
                ' Any failure, including a cast of an unexpected value, is wrapped in
                ' DatabaseException.
                Throw New DatabaseException(ex, "Failed to select Extension data!")
            End Try
        End Sub
        ''' <summary>
        ''' Re-reads only the row header for the entity while the flush lock is held, picking up the
        ''' RowID and stamps of a row another instance may have inserted; RowData and RowMods are
        ''' left alone, so pending edits are applied on top of that row.
        ''' </summary>
        Private Sub PreFlush()
            '-------------------------------------------------------------------------------
            Dim sb As New StringBuilder
            Dim tbl As Cache.Table = Me.GetTable()

            ' Select statement
            sb.Append("SELECT TOP 1 ")
            sb.Append("[RowID]").Append(", ")
            sb.Append("[RowCreatedBy]").Append(", ")
            sb.Append("[RowCreatedDate]").Append(", ")
            sb.Append("[RowChangedBy]").Append(", ")
            sb.AppendLine("[RowChangedDate]")

            sb.Append("FROM ").AppendLine(tbl.DatabaseName)
            sb.Append("WHERE ").Append("[EntityID]").Append(" = :ent")

            ' Execute
            Dim q As ISQLQuery = CurrentSession.CreateSQLQuery(sb.ToString(), False)

            q.SetInt32("ent", Me.EntityID)
            Try
                Dim obj() As Object = q.Result(Of Object())()
                ' Parse object results.
                If obj IsNot Nothing Then
                    Me.RowID = obj(0)
                    Me.CreatedBy = DirectCast(obj(1), String)
                    Me.CreatedDate = DirectCast(obj(2), Date)
                    ' Handle Change Information - nullable
                    If obj(4) IsNot Nothing Then
                        Me.ChangedBy = DirectCast(obj(3), String)
                        Me.ChangedDate = DirectCast(obj(4), Date)
                    End If
                End If
            Catch ex As Exception
                Throw New DatabaseException(ex, "Failed to select Extension data!")
            End Try
        End Sub
        ''' <summary>
        ''' Inserts only the modified columns, each bound as :col plus its ID; with modifications on
        ''' columns 3 and 7 the values list reads (:ent, :crb, :crd, :col3, :col7). The batch ends
        ''' with SELECT SCOPE_IDENTITY(), whose result becomes RowID.
        ''' </summary>
        Private Sub InsertRow()
            '-------------------------------------------------------------------------------
            Dim sb As New StringBuilder
            Dim tbl As Cache.Table = Me.GetTable()

            ' Insert header.
            sb.Append("INSERT INTO ")
            sb.Append(tbl.DatabaseName).AppendLine(" (")
            ' Columns
            sb.Append("[EntityID]").Append(", ")
            sb.Append("[RowCreatedBy]").Append(", ")
            sb.Append("[RowCreatedDate]")
            Dim cols As New List(Of Cache.Column)()
            For Each c In tbl.Columns
                If Me.HasMods(c.ID) Then
                    sb.Append(", ").Append(c.DatabaseName)
                    cols.Add(c)
                End If
            Next
            sb.AppendLine(")")
            ' Default values
            sb.Append("VALUES (:ent, :crb, :crd")
            For Each c In cols
                sb.Append(", :col").Append(c.ID)
            Next
            sb.AppendLine(")")

            ' Retrieve primary key.
            sb.AppendLine("SELECT SCOPE_IDENTITY() AS [ID]")

            ' Execute
            Dim q As ISQLQuery = CurrentSession.CreateSQLQuery(sb.ToString(), False)

            ' Creation info is set on the instance before execution so the audit row can reuse it.
            Me.CreatedBy = CurrentUser.GetName()
            Me.CreatedDate = Date.Now

            q.SetInt32("ent", Me.EntityID)
            q.SetString("crb", Me.CreatedBy)
            q.SetTimestamp("crd", Me.CreatedDate.Value)
            For Each c In cols
                c.SetParameter(q, "col" & c.ID, Me.GetMods(c.ID))
            Next
            ' Declares the ID scalar so Result returns the new identity as an Int32.
            q.AddScalar("ID", NHibernateUtil.Int32)
            Try
                Me.RowID = q.Result(Of Integer)()
            Catch ex As Exception
                Throw New DatabaseException(ex, "Failed to insert Extension data!")
            End Try

            ' Do Auditing
            If AuditEngine.IsEnabled Then
                ' This runs before Flush merges RowMods into RowData, but AuditRow reads through
                ' GetData, which prefers RowMods, so the audit row carries the new values.
                Me.AuditRow(AuditEvent.Insert)
            End If
        End Sub
        ''' <summary>
        ''' Writes the change stamp plus every modified column for the row with this RowID; each
        ''' column assignment starts with a comma because the two change columns always come first.
        ''' </summary>
        Private Sub UpdateRow()
            '-------------------------------------------------------------------------------
            Dim sb As New StringBuilder
            Dim tbl As Cache.Table = Me.GetTable()

            ' Update header.
            sb.Append("UPDATE ")
            sb.Append(tbl.DatabaseName).AppendLine(" SET")
            ' Columns assignments.
            sb.Append("[RowChangedBy]").AppendLine(" = :chb,")
            sb.Append("[RowChangedDate]").AppendLine(" = :chd")
            Dim cols As New List(Of Cache.Column)()
            For Each c In tbl.Columns
                If Me.HasMods(c.ID) Then
                    sb.Append(", ").Append(c.DatabaseName)
                    sb.Append(" = :col").Append(c.ID)
                    cols.Add(c)
                End If
            Next
            sb.AppendLine()
            ' Where clause
            sb.Append("WHERE ").Append("[RowID]").AppendLine(" = :row")

            ' Execute
            Dim q As ISQLQuery = CurrentSession.CreateSQLQuery(sb.ToString(), False)

            ' Set before execution so an Update audit row records the same user and time.
            Me.ChangedBy = CurrentUser.GetName()
            Me.ChangedDate = Date.Now

            q.SetInt32("row", Me.RowID)
            q.SetString("chb", Me.ChangedBy)
            q.SetTimestamp("chd", Me.ChangedDate.Value)
            For Each c In cols
                c.SetParameter(q, "col" & c.ID, Me.GetMods(c.ID))
            Next

            Dim i As Integer
            Try
                ' Execute returns the affected row count; zero, meaning no row has this RowID,
                ' skips the audit.
                i = q.Execute()
            Catch ex As Exception
                Throw New DatabaseException(ex, "Failed to update Extension data!")
            End Try

            ' Do Auditing
            If i > 0 AndAlso AuditEngine.IsEnabled Then
                Me.AuditRow(AuditEvent.Update)
            End If
        End Sub
        ''' <summary>
        ''' Deletes by RowID only; with RowID zero no row matches, the count is zero and IsDeleted
        ''' stays False.
        ''' </summary>
        Private Sub DeleteRow()
            '-------------------------------------------------------------------------------
            Dim sb As New StringBuilder
            Dim tbl As Cache.Table = Me.GetTable()

            ' Delete header.
            sb.Append("DELETE FROM ")
            sb.AppendLine(tbl.DatabaseName)
            ' Where clause
            sb.Append("WHERE ").Append("[RowID]").AppendLine(" = :row")

            ' Execute
            Dim q As ISQLQuery = CurrentSession.CreateSQLQuery(sb.ToString(), False)

            ' The change stamp is not written to the table; it is set so the Delete audit row
            ' records who removed the row and when.
            Me.ChangedBy = CurrentUser.GetName()
            Me.ChangedDate = Date.Now

            q.SetInt32("row", Me.RowID)

            Dim i As Integer
            Try
                i = q.Execute()
            Catch ex As Exception
                Throw New DatabaseException(ex, "Failed to delete Extension data!")
            End Try

            ' Do Auditing
            If i > 0 Then
                '-----------------------------------------------
                ' A row was actually deleted.
                If AuditEngine.IsEnabled Then
                    Me.AuditRow(AuditEvent.Delete)
                End If
                ' Mark this DAO as deleted.
                Me.IsDeleted = True
            End If
        End Sub
        ''' <summary>
        ''' Copies the row's state into the table's audit table together with the event code and
        ''' time. Change columns are included only when ChangedDate has a value. A table column is
        ''' included only when GetData returns something other than Nothing, so Nothing values are
        ''' left out of the INSERT.
        ''' </summary>
        Private Sub AuditRow(ev As AuditEvent)
            '-------------------------------------------------------------------------------
            Dim sb As New StringBuilder
            Dim tbl As Cache.Table = Me.GetTable()

            ' Insert header.
            sb.Append("INSERT INTO ")
            sb.Append(tbl.DatabaseNameAudit)
            sb.AppendLine(" (")
            ' Columns
            sb.Append("[AuditDate]").Append(", ")
            sb.Append("[AuditEvent]").Append(", ")
            sb.Append("[RowID]").Append(", ")
            sb.Append("[EntityID]").Append(", ")
            sb.Append("[RowCreatedBy]").Append(", ")
            sb.Append("[RowCreatedDate]")
            If Me.ChangedDate IsNot Nothing Then
                sb.Append(", ").Append("[RowChangedBy]")
                sb.Append(", ").Append("[RowChangedDate]")
            End If
            Dim cols As New List(Of Cache.Column)()
            For Each c In tbl.Columns
                If Me.HasData(c.ID) Then
                    sb.Append(", ").Append(c.DatabaseName)
                    cols.Add(c)
                End If
            Next
            sb.AppendLine(")")
            ' Default values
            sb.Append("VALUES (:adt, :aev, :row, :ent, :crb, :crd")
            If Me.ChangedDate IsNot Nothing Then
                sb.Append(", :chb, :chd")
            End If
            For Each c In cols
                sb.Append(", :col").Append(c.ID)
            Next
            sb.AppendLine(")")

            ' Execute
            Dim q As ISQLQuery = CurrentSession.CreateSQLQuery(sb.ToString(), False)

            q.SetTimestamp("adt", Date.Now)
            ' The AuditEvent value is stored as its integer code.
            q.SetInt32("aev", ev)
            q.SetInt32("row", Me.RowID)
            q.SetInt32("ent", Me.EntityID)
            q.SetString("crb", Me.CreatedBy)
            ' Requires CreatedDate to have been loaded by SelectRow or PreFlush, or set by
            ' InsertRow; .Value on an empty Nullable throws.
            q.SetTimestamp("crd", Me.CreatedDate.Value)
            If Me.ChangedDate IsNot Nothing Then
                q.SetString("chb", Me.ChangedBy)
                q.SetTimestamp("chd", Me.ChangedDate.Value)
            End If
            For Each c In cols
                c.SetParameter(q, "col" & c.ID, Me.GetData(c.ID))
            Next
            Try
                q.Execute()
            Catch ex As Exception
                Throw New DatabaseException(ex, "Failed to audit Extension data!")
            End Try
        End Sub
        ''' <summary>
        ''' With old False, a pending modification wins; with old True, or when no modification
        ''' exists, the loaded value is returned. A column found in neither dictionary yields
        ''' Nothing.
        ''' </summary>
        Private Function GetData(colID As Integer, Optional old As Boolean = Nothing) As Object
            '-------------------------------------------------------------------------------
            Dim obj As Object = Nothing
            If old OrElse Not Me.RowMods.TryGetValue(colID, obj) Then
                Me.RowData.TryGetValue(colID, obj)
            End If
            Return obj
        End Function
        ''' <summary>
        ''' Returns Nothing both for a column without a modification and for one modified to
        ''' Nothing; HasMods tells the two apart.
        ''' </summary>
        Private Function GetMods(colID As Integer) As Object
            '-------------------------------------------------------------------------------
            Dim obj As Object = Nothing
            Me.RowMods.TryGetValue(colID, obj)
            Return obj
        End Function
        Private Function HasData(colID As Integer) As Boolean
            '-------------------------------------------------------------------------------
            Return Me.GetData(colID) IsNot Nothing
        End Function
        Private Function HasMods(colID As Integer) As Boolean
            '-------------------------------------------------------------------------------
            Return Me.RowMods.ContainsKey(colID)
        End Function

        ''' <summary>
        ''' FlushLock guards only the FlushLocks and FlushLockCounts dictionaries. The per-key objects
        ''' inside FlushLocks are what Flush locks on.
        ''' </summary>
        Private Shared ReadOnly FlushLock As New Object()
        ''' <summary>
        ''' Lock objects per GetKey key, created on first use and removed when the last user
        ''' releases them.
        ''' </summary>
        Private Shared ReadOnly FlushLocks As New Dictionary(Of String, Object)
        ''' <summary>
        ''' Number of flushes currently holding or waiting for each key's lock object.
        ''' </summary>
        Private Shared ReadOnly FlushLockCounts As New Dictionary(Of String, Integer)

        ''' <summary>
        ''' For example, when two threads flush entity 345 of extension 12, both get the same object
        ''' for key 12:345 and the count becomes 2.
        ''' </summary>
        Private Function AcquireLock() As Object
            Dim key As String = Me.GetKey()
            Dim locker As Object = Nothing
            SyncLock ExtensionDAO.FlushLock
                If Not ExtensionDAO.FlushLocks.TryGetValue(key, locker) Then
                    locker = New Object()
                    ExtensionDAO.FlushLocks(key) = locker
                End If
                Dim count As Integer = 0
                ExtensionDAO.FlushLockCounts.TryGetValue(key, count)
                ExtensionDAO.FlushLockCounts(key) = count + 1
            End SyncLock
            Return locker
        End Function
        Private Sub ReleaseLock()
            Dim key As String = Me.GetKey()
            SyncLock ExtensionDAO.FlushLock
                Dim count As Integer = 0
                ' Decrements while other flushes still use the key; the last release, at count 1,
                ' drops both entries so the dictionaries do not grow with every entity flushed.
                If ExtensionDAO.FlushLockCounts.TryGetValue(key, count) AndAlso count > 1 Then
                    ExtensionDAO.FlushLockCounts(key) = count - 1
                Else
                    ExtensionDAO.FlushLockCounts.Remove(key)
                    ExtensionDAO.FlushLocks.Remove(key)
                End If
            End SyncLock
        End Sub
        Private Function GetKey() As String
            ' Combines the extension Id and the entity ID, for example 12:345, so different
            ' extensions of the same entity lock separately.
            Return String.Format("{0}:{1}", Me.Target.Id, Me.EntityID)
        End Function
        Private Function GetTable() As Cache.Table
            ' Table and column metadata come from the shared table cache for this extension.
            Return Cache.TableCache.Instance.GetTable(Me.Target)
        End Function
    End Class
End Namespace
