' Imports a worksheet of entities of one target entity type, in two passes. _Validate classifies
' each header from column 2 onward into ColumnTypes (and ACLMap for ACL columns), then checks
' every row against that map. _Import walks the rows in batches, each in its own CoreSession and
' CoreTransaction, loading or creating each row's entity and applying each classified column.
' ColumnTypes and ACLMap are filled only by header validation, so import relies on validation
' having run first. The constructor indexes the names in column 1 and registers the loader with
' the task cache, so other code can resolve or create entities of this sheet by name through
' GetEntity and GetEntityIdByName.
Imports LorroZa.Core
Imports Sydatra.Core
Imports Sydatra.Core.Internals

Namespace Services.DataLoader

  Friend NotInheritable Class EntityLoader
    Inherits ExtLoader

    ''' <summary>
    ''' Fixed worksheet columns: column 0 holds the entity id and column 1 the entity name; every
    ''' column from 2 onward is classified by its header.
    ''' </summary>
    Private Enum Column As Integer
      ID = 0
      Name = 1
      Optional1 = 2
    End Enum

    ''' <summary>
    ''' Meaning assigned to a data column by header validation; Ignore marks a column that both
    ''' passes skip.
    ''' </summary>
    Private Enum ColumnType
      Ignore = 0
      ACL = 1
      Description = 2
      Extension = 3
      Icon = 4
      Parent = 5
      Process = 6
      Tags = 7
    End Enum

    Private _targetType As EntityType


#Region " Fields "

    ''' <summary>
    ''' Row number to the id of an entity created during this run, used when the row's ID cell is
    ''' empty.
    ''' </summary>
    Private ReadOnly EntityIDs As New Dictionary(Of Integer, Integer)
    ''' <summary>
    ''' Name to the number of rows carrying that name, compared case-insensitively.
    ''' </summary>
    Private ReadOnly EntityNames As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Name to its row; with duplicate names the last row wins, because later rows overwrite
    ''' earlier ones.
    ''' </summary>
    Private ReadOnly EntityNameRows As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Column number to its classification, filled by ValidateHeaders and read by both row passes.
    ''' </summary>
    Private ReadOnly ColumnTypes As New Dictionary(Of Integer, ColumnType)
    ''' <summary>
    ''' Column number to the identity and permissions parsed from an ACL header.
    ''' </summary>
    Private ReadOnly ACLMap As New Dictionary(Of Integer, EntACL)

#End Region


#Region " Init "

    ''' <summary>
    ''' Registers with the cache and indexes names immediately, so other loaders can look up this
    ''' sheet's entities before validation or import runs.
    ''' </summary>
    Friend Sub New(ByVal task As DataLoaderTask, ByVal worksheet As Aspose.Cells.Worksheet, ByVal customID As String)
      MyBase.New(task, worksheet)
      Me._TargetName = customID
      task.Cache.AddEntityLoader(Me)
      InitEntityNames()
    End Sub

#End Region


#Region " Import "

    Protected Overrides Sub _Import()
      Dim tt As New Stopwatch : tt.Start()

      ' Rows are split into batches of ROWS_PER_TX; if that were 100 and there were 250 rows, the
      ' batches would be 1-100, 101-200 and 201-250, with Math.Min clamping the last one.
      For row1 As Integer = 1 To Me.MaxDataRow Step ROWS_PER_TX
        Dim row2 = Math.Min(Me.MaxDataRow, row1 + ROWS_PER_TX - 1)
        Using New CoreSession()
          Using New CoreTransaction()
            ImportRows(row1, row2, tt)
          End Using
          PutValues()
        End Using
      Next row1

      Me.Task.LogInfo("Processed {0} entities.", Me.MaxDataRow)
    End Sub

    Private Sub ImportRows(ByVal row1 As Integer, ByVal row2 As Integer, ByVal sw As Stopwatch)
      ' Clears the cached type so the TargetType getter reloads it from TargetName inside the new
      ' session for each batch.
      Me.TargetType = Nothing

      For r As Integer = row1 To row2
        Me.ImportRow(CInt(r))
        Me.FlushDAOs()

        ' Logs progress at most about once per second, then restarts the timer.
        If sw.ElapsedMilliseconds >= 1000 Then
          Me.Task.LogInfo("Processed {0} entities ...", r)
          sw.Restart()
        End If
      Next r
    End Sub

    Private Sub ImportRow(ByVal row As Integer)
      ' The id comes from the ID cell or from an id assigned earlier in this run, for example by
      ' GetEntity, so such a row is loaded rather than created a second time.
      Dim id As Integer? = Me.GetEntityId(row)
      Dim name As String = Me.GetString(row, 1, True)

      Dim ent As EntityBase = Nothing
      If id.HasValue Then
        ent = PersistableBase(Of EntityBase, Integer).Load(id.Value)
        ent.Name = name
      Else
        ' A row with no id creates a new entity, and its id is recorded and written back to column
        ' 0.
        ent = Me.TargetType.CreateEntity(name)
        Me.SetEntityId(row, ent.Id)
      End If

      ' Columns without an entry in ColumnTypes, or marked Ignore, fall through the Select
      ' untouched.
      For col As Integer = 2 To Me.MaxDataColumn
        Dim ct As ColumnType = ColumnType.Ignore
        If Me.ColumnTypes.TryGetValue(col, ct) Then
          Select Case ct
            Case ColumnType.ACL
              ImportACL(row, col, ent)

            Case ColumnType.Description
              ImportDescription(row, col, ent)

            Case ColumnType.Extension
              ' Extension values are written by id; the last argument is always zero here.
              ImportExtension(row, col, ent.Id, 0)

            Case ColumnType.Icon
              ImportIcon(row, col, ent)

            Case ColumnType.Parent
              ImportParent(row, col, ent)

            Case ColumnType.Process
              ImportProcess(row, col, ent)

            Case ColumnType.Tags
              ImportTags(row, col, ent)

          End Select
        End If
      Next col
    End Sub

    Private Sub ImportACL(ByVal row As Integer, ByVal col As Integer, ByVal ent As EntityBase)
      ' A Nothing result leaves the ACL unchanged.
      Dim sac As String = Me.GetAction(row, col, {ACTION_IGNORE})
      If sac Is Nothing Then Return

      ' The identity and permissions come from the column header, not from the cell; the cell only
      ' says which action to apply.
      Dim acl As EntACL = Me.ACLMap(col)
      Dim ide As Security.Identity = acl.GetIdentity(Me.Task.Cache)

      Select Case sac.ToLower
        Case ACTION_ADD
          ' Add skips an identity already in the ACL, while replace below calls Add regardless of
          ' that.
          If Not ent.ACL.Contains(ide) Then ent.ACL.Add(ide, acl.Allow, acl.Deny)

        Case ACTION_REMOVE
          ent.ACL.Remove(ide)

        Case ACTION_REPLACE
          ent.ACL.Add(ide, acl.Allow, acl.Deny)

      End Select
    End Sub

    Private Sub ImportDescription(ByVal row As Integer, ByVal col As Integer, ByVal ent As EntityBase)
      Dim txt As String = Me.GetAction(row, col, {ACTION_IGNORE})
      If txt Is Nothing Then Return

      ' The remove action clears the field, and any other text becomes the new value.
      Select Case txt.ToLower
        Case ACTION_REMOVE
          ent.Description = Nothing
        Case Else
          ent.Description = txt
      End Select
    End Sub

    Private Sub ImportIcon(ByVal row As Integer, ByVal col As Integer, ByVal ent As EntityBase)
      Dim txt As String = Me.GetAction(row, col, {ACTION_IGNORE})
      If txt Is Nothing Then Return

      Select Case txt.ToLower
        Case ACTION_REMOVE
          ent.Icon = Nothing
        Case Else
          ent.Icon = txt
      End Select
    End Sub

    Private Sub ImportParent(ByVal row As Integer, ByVal col As Integer, ByVal ent As EntityBase)
      Dim txt As String = Me.GetAction(row, col, {ACTION_IGNORE})
      If txt Is Nothing Then Return

      Select Case txt.ToLower
        Case ACTION_REMOVE
          ent.SetParent(Nothing)

        Case Else
          ' Any text other than remove is read as an entity reference and resolved through the
          ' task cache.
          Dim er As EntRef = EntRef.Parse(txt)
          Dim p As EntityBase = Me.Task.Cache.GetEntityByRef(er)
          ent.SetParent(p)
          ' Writes the resolved parent back as its name followed by its id in braces, for example
          ' "Plant A {42}".
          PutValue(row, col, String.Format("{0} {{{1}}}", p.Name, p.Id))

      End Select
    End Sub

    Private Sub ImportProcess(ByVal row As Integer, ByVal col As Integer, ByVal ent As EntityBase)
      ' An entity that already has a process keeps it; this column only fills an empty one.
      If ent.Process IsNot Nothing Then Return

      Dim idstr As String = Me.GetString(row, col, True)
      If String.IsNullOrWhiteSpace(idstr) Then Return

      ' The cell holds "stage:status"; ValidateProcess rejects any value that does not split into
      ' exactly two parts.
      Dim ids As String() = idstr.Split(":"c)
      Dim ps As ProcessStage = ProcessStage.Load(ids(0))
      Dim pt As ProcessStatus = ProcessStatus.Load(ids(1))
      ent.AssignProcess(ps, pt)
    End Sub

    Private Sub ImportTags(ByVal row As Integer, ByVal col As Integer, ByVal ent As EntityBase)
      Dim txt As String = Me.GetAction(row, col, {ACTION_IGNORE})
      If txt Is Nothing Then Return

      ' Tags are comma-separated; a leading "-" removes that tag, so "red, -blue" adds red and
      ' removes blue.
      Dim tgs As String() = txt.Split({","c}, StringSplitOptions.RemoveEmptyEntries)
      For Each t As String In tgs
        t = t.Trim
        If t.StartsWith("-") Then
          ent.RemoveTag(t.Substring(1))
        Else
          ent.AddTag(t)
        End If
      Next t
    End Sub

#End Region


#Region " Validate "

    ''' <summary>
    ''' Header and row checks share one session and transaction, since both load elements from the
    ''' store.
    ''' </summary>
    Protected Overrides Sub _Validate()
      Using New CoreSession()
        Using New CoreTransaction()
          Me.ValidateHeaders()
          Me.ValidateData()
        End Using
      End Using
    End Sub

    Private Sub ValidateHeaders()
      For col As Integer = 2 To Me.MaxDataColumn
        ' Each column starts as Ignore, so a header that fails validation leaves its column
        ' skipped by both passes.
        Me.ColumnTypes(col) = ColumnType.Ignore
        Dim text As String = GetHeader(col)
        If text IsNot Nothing Then
          ' Header names are matched case-insensitively; anything else is parsed as an ACL or
          ' extension header.
          Select Case text.ToLower
            Case "description"
              Me.ValidateDescriptionHeader(col)

            Case "icon"
              Me.ValidateIconHeader(col)

            Case "parent"
              Me.ValidateParentHeader(col)

            Case "process"
              Me.ValidateProcessHeader(col)

            Case "tags"
              Me.ValidateTagsHeader(col)

            Case Else
              Me.ValidateHeader(col, text)

          End Select
        End If
      Next col

      ' Only root entity types may be imported without a Parent column.
      If Not Me.ColumnTypes.Values.Contains(ColumnType.Parent) AndAlso Not Me.TargetType.IsRoot Then
        Me.AddError(0, 1, "Parent column required!")
      End If
    End Sub

    Private Sub ValidateHeader(ByVal col As Integer, ByVal header As String)
      Dim typ As String
      Dim ids As String
      ' A header "type=ids" names its kind explicitly; without an "=" (or with one in first
      ' position) it is treated as an extension, unless the part before ":" names a known group or
      ' user, which makes it an ACL column.
      Dim e As Integer = header.IndexOf("="c)
      If e > 0 Then
        typ = header.Substring(0, e).Trim
        ids = header.Substring(e + 1).Trim
      Else
        typ = "ext"
        ids = header
        Dim idn As String = ids.Split(":"c)(0).Trim()
        If Me.Task.Cache.IsGroup(idn) OrElse Me.Task.Cache.IsUser(idn) Then
          typ = "acl"
        End If
      End If

      Select Case typ.ToLower
        Case "acl"
          Me.ValidateACLHeader(col, ids)

        Case "ext", "extension"
          If Me.ValidateExtensionHeader(col, ids, False) Then
            Me.ColumnTypes(col) = ColumnType.Extension
          End If

        Case Else
          Me.AddError(0, col, "Unrecognized header!")

      End Select
    End Sub

    Private Sub ValidateACLHeader(ByVal col As Integer, ByVal idstr As String)
      If Not Me.TargetType.IsSecurable Then
        Me.AddError(0, col, "{0} is not Securable!", Me.TargetType.CustomId)
        Return
      End If

      ' ids is "identity[:allow[:deny]]"; permissions that are left out stay 0.
      If String.IsNullOrWhiteSpace(idstr) Then
        Me.AddError(0, col, "ACL rule required!")
        Return
      End If

      Dim ids As String() = idstr.Split(":"c)
      Dim idname As String = ids(0).Trim
      Dim isgrp As Boolean = False
      ' Groups are checked before users, so a name known as both is treated as a group.
      If Me.Task.Cache.IsGroup(idname) Then
        isgrp = True
      ElseIf Not Me.Task.Cache.IsUser(idname) Then
        Me.AddError(0, col, "Identity not found!")
        Return
      End If

      Dim alw As Integer = 0
      Dim dny As Integer = 0
      If ids.Length > 1 Then alw = EntACL.ToPermissions(Me, col, ids(1))
      If ids.Length > 2 Then dny = EntACL.ToPermissions(Me, col, ids(2))

      Me.ACLMap(col) = New EntACL(idname, isgrp, alw, dny)
      Me.ColumnTypes(col) = ColumnType.ACL
    End Sub

    Private Sub ValidateDescriptionHeader(ByVal col As Integer)
      ' The check runs left to right, so the first Description column is kept and each later one
      ' is reported.
      If Me.ColumnTypes.Values.Contains(ColumnType.Description) Then
        Me.AddError(0, col, "Only one Description column is allowed!")
      Else
        Me.ColumnTypes(col) = ColumnType.Description
      End If
    End Sub

    Private Sub ValidateIconHeader(ByVal col As Integer)
      If Me.ColumnTypes.Values.Contains(ColumnType.Icon) Then
        Me.AddError(0, col, "Only one Icon column is allowed!")
      Else
        Me.ColumnTypes(col) = ColumnType.Icon
      End If
    End Sub

    Private Sub ValidateParentHeader(ByVal col As Integer)
      If Me.ColumnTypes.Values.Contains(ColumnType.Parent) Then
        Me.AddError(0, col, "Only one Parent column is allowed!")
      Else
        Me.ColumnTypes(col) = ColumnType.Parent
      End If
    End Sub

    Private Sub ValidateProcessHeader(ByVal col As Integer)
      If Me.ColumnTypes.Values.Contains(ColumnType.Process) Then
        Me.AddError(0, col, "Only one Process column is allowed!")
      Else
        Me.ColumnTypes(col) = ColumnType.Process
      End If
    End Sub

    Private Sub ValidateTagsHeader(ByVal col As Integer)
      If Me.ColumnTypes.Values.Contains(ColumnType.Tags) Then
        Me.AddError(0, col, "Only one Tags column is allowed!")
      Else
        Me.ColumnTypes(col) = ColumnType.Tags
      End If
    End Sub

    Private Sub ValidateData()
      ' Rows are checked one by one; AddError records each problem and the loop goes on.
      For row As Integer = 1 To Me.MaxDataRow
        Dim id As Integer? = Me.GetEntityId(row)
        Dim nam As String = Me.GetString(row, 1, "Entity Name", 255, True)

        Dim ent As EntityBase = Nothing
        If id.HasValue Then
          ent = PersistableBase(Of EntityBase, Integer).Load(id.Value)
          ' A row whose id does not load is reported, and ent stays Nothing for the parent check
          ' below.
          If ent Is Nothing Then Me.AddError(row, 0, "Entity not found!")
        End If

        For col As Integer = 2 To Me.MaxDataColumn
          Dim ct As ColumnType = ColumnType.Ignore
          If Me.ColumnTypes.TryGetValue(col, ct) Then
            Select Case ct
              Case ColumnType.ACL
                Me.ValidateACL(row, col)

              Case ColumnType.Description
                Me.ValidateDescription(row, col)

              Case ColumnType.Extension
                Me.ValidateExtension(row, col)

              Case ColumnType.Icon
                Me.ValidateIcon(row, col)

              Case ColumnType.Parent
                Me.ValidateParent(row, col, ent)

              Case ColumnType.Process
                Me.ValidateProcess(row, col)

              Case ColumnType.Tags
                Me.ValidateTags(row, col)

            End Select
          End If
        Next col
      Next row
    End Sub

    Private Sub ValidateACL(ByVal row As Integer, ByVal col As Integer)
      Dim sac As String = Me.GetAction(row, col, {ACTION_IGNORE, ACTION_ADD, ACTION_REMOVE, ACTION_REPLACE})
      If sac IsNot Nothing Then Me.AddError(row, col, "Unrecognized action!")
    End Sub

    Private Sub ValidateDescription(ByVal row As Integer, ByVal col As Integer)
      Dim txt As String = Me.GetString(row, col, "Entity Description", 1000, False)
    End Sub

    Private Sub ValidateIcon(ByVal row As Integer, ByVal col As Integer)
      Dim txt As String = Me.GetString(row, col, "Entity Icon", 50, False)
    End Sub

    Private Sub ValidateParent(ByVal row As Integer, ByVal col As Integer, ByVal ent As EntityBase)
      ' An empty or missing action is treated as ignore.
      Dim txt As String = Me.GetAction(row, col)
      If txt Is Nothing Then txt = ACTION_IGNORE

      Select Case txt.ToLower
        Case ACTION_IGNORE
          ' Ignore is acceptable for existing entities, but a new entity of a non-root type must
          ' be given a parent.
          If ent Is Nothing AndAlso Not Me.TargetType.IsRoot Then
            Me.AddError(row, col, "Parent is required!")
          End If

        Case ACTION_REMOVE
          If Not Me.TargetType.IsRoot Then
            Me.AddError(row, col, "Parent is required!")
          End If

        Case Else
          ' Bracketed text that is not one of the handled actions is an action this column does
          ' not support.
          If txt.StartsWith("[") AndAlso txt.EndsWith("]") Then
            Me.AddError(row, col, "Unrecognized action!")
            Return
          End If

          Dim er As EntRef = Me.ValidateEntRef(row, col, txt)
          If er.IsValid Then
            Dim et As EntityType = Nothing
            ' The parent's type comes from the reference's type when it has one, otherwise from
            ' the entity its id loads.
            If er.Type IsNot Nothing Then
              et = ElementWithCustomId(Of EntityType, Integer).Load(er.Type)
            ElseIf er.Id.HasValue Then
              et = PersistableBase(Of EntityBase, Integer).Load(er.Id.Value).Type
            End If

            If et Is Nothing Then
              Me.AddError(row, col, "Cannot determine Entity Type of parent!")
            ElseIf Not et.Links.Contains(Me.TargetType) Then
              Me.AddError(row, col, "Entity Type '{0}' does not support '{1}' children!", et.CustomId, Me.TargetType.CustomId)
            End If
          End If

      End Select
    End Sub

    Private Sub ValidateProcess(ByVal row As Integer, ByVal col As Integer)
      Dim idstr As String = Me.GetString(row, col, True)
      If idstr Is Nothing Then Return

      Dim ids As String() = idstr.Split(":"c)
      ' The value must be exactly "stage:status"; "a" or "a:b:c" are both rejected.
      If ids.Length <> 2 Then
        Me.AddError(row, col, "Invalid Process Stage/Status format!")
        Return
      End If
      Dim ps As ProcessStage = ProcessStage.Load(ids(0))
      Dim pt As ProcessStatus = ProcessStatus.Load(ids(1))

      If ps Is Nothing Then
        Me.AddError(row, col, "Process Stage not found!")
        Return
      End If
      If pt Is Nothing Then
        Me.AddError(row, col, "Process Status not found!")
        Return
      End If

      ' The stage must belong to a process of the target entity type, and the status to that same
      ' process.
      If ps.Process.EntityType.Id <> Me.TargetType.Id Then
        Me.AddError(row, col, "Process Stage must be from a '{0}' Process!", Me.TargetType.CustomId)
      ElseIf pt IsNot Nothing AndAlso ps.Process.Id <> pt.Process.Id Then
        Me.AddError(row, col, "Process Stage and Status must be from the same Process!")
      End If
    End Sub

    Private Sub ValidateTags(ByVal row As Integer, ByVal col As Integer)
      Dim txt As String = Me.GetString(row, col, True)
      If txt Is Nothing Then Return

      Dim bad As New Tags.TagSet
      Dim tgs As Tags.TagSet = Me.Task.Cache.GetTags()

      Dim tls As String() = txt.Split({","c}, StringSplitOptions.RemoveEmptyEntries)
      For Each tg As String In tls
        tg = tg.Trim
        ' The "-" removal marker is stripped before lookup; a lone "-" is kept as it is and
        ' checked as a tag name.
        If tg.StartsWith("-") AndAlso tg.Length > 1 Then
          tg = tg.Substring(1)
        End If

        If Not tgs.Contains(tg) Then
          bad.Add(tg)
        End If
      Next

      ' All unknown tags in the cell are reported in one error, sorted by name.
      If bad.Count > 0 Then
        Me.AddError(row, col, "Undefined tags: {0}",
                    String.Join(",", bad.OrderBy(Function(n) n)))
      End If
    End Sub

#End Region


#Region " Methods "

    ''' <summary>
    ''' Counts every name, records its last row and registers it with the cache under this loader's
    ''' target name; empty names are skipped.
    ''' </summary>
    Private Sub InitEntityNames()
      For row As Integer = 1 To Me.MaxDataRow
        Dim nam As String = Me.GetString(row, 1, True)
        If nam IsNot Nothing Then
          Dim c As Integer = 0
          Me.EntityNames.TryGetValue(nam, c)
          Me.EntityNames(nam) = c + 1

          Me.EntityNameRows(nam) = row
          Me.Task.Cache.AddEntity(nam, Me.TargetName)
        End If
      Next row
    End Sub

    ''' <summary>
    ''' Resolves a name from this sheet to an entity, creating it on first use when its row has no
    ''' id yet and recording that id for the row; returns Nothing for names not on this sheet.
    ''' </summary>
    Friend Function GetEntity(ByVal name As String) As EntityBase
      Dim r As Integer = 0
      If Me.EntityNameRows.TryGetValue(name, r) Then
        ' Entity exists in this spreadsheet. 
        ' Get or create entity.
        Dim id As Integer? = GetEntityId(r)
        If id.HasValue Then
          Return PersistableBase(Of EntityBase, Integer).Load(id.Value)
        Else
          Dim ent = Me.TargetType.CreateEntity(name)
          SetEntityId(r, ent.Id)
          Return ent
        End If
      Else
        ' Entity is not in this spreadsheet.
        Return Nothing
      End If
    End Function

    ''' <summary>
    ''' Returns 0 for names not on this sheet; a count above 1 means the name is duplicated.
    ''' </summary>
    Friend Function GetEntityCountByName(ByVal name As String) As Integer
      Dim c As Integer = 0
      Me.EntityNames.TryGetValue(name, c)
      Return c
    End Function

    Friend Function GetEntityIdByName(ByVal name As String) As Integer?
      Dim r As Integer = 0
      If Me.EntityNameRows.TryGetValue(name, r) Then
        Return Me.GetEntityId(r)
      End If
      Return Nothing
    End Function

    ''' <summary>
    ''' Prefers the ID cell, then an id assigned to the row in this run, otherwise Nothing.
    ''' </summary>
    Private Function GetEntityId(ByVal row As Integer) As Integer?
      Dim eid As Integer? = Me.GetInt(row, CInt(Column.ID), Nothing)
      If eid.HasValue Then
        Return eid
      Else
        Dim id As Integer = 0
        If Me.EntityIDs.TryGetValue(row, id) Then
          Return id
        Else
          Return eid
        End If
      End If
    End Function

    ''' <summary>
    ''' Keeps the id in memory and also writes it to column 0 of the row.
    ''' </summary>
    Private Sub SetEntityId(ByVal row As Integer, ByVal id As Integer)
      Me.EntityIDs(row) = id
      Me.PutValue(row, 0, id)
    End Sub

#End Region


#Region " Properties "

    Friend ReadOnly Property TargetName As String

    Private Property TargetType As EntityType
      Get
        If _targetType Is Nothing Then
          ' Loaded lazily by custom id from TargetName and cached until ImportRows clears it.
          _targetType = Sydatra.Core.Internals.ElementWithCustomId(Of EntityType, Integer).Load(Me.TargetName)
        End If
        Return _targetType
      End Get
      Set(value As EntityType)
        _targetType = value
      End Set
    End Property

#End Region

  End Class

End Namespace
