' Imports the rows of one worksheet as entities of a single entity type, first validating and then
' importing. Validation maps each optional column's header to a column kind, storing ACL rules per
' column, and then checks every named row cell by cell. Import walks the rows in batches of
' ROWS_PER_TX, each inside its own DataSession, loading or creating each row's entity and applying
' every mapped column's cell to it. ImportRow acts only on columns that ValidateHeaders recorded,
' so headers must be validated before rows are imported. The constructor registers the loader and
' every row name with the task cache, so other loaders can resolve names through GetEntity or
' GetEntityIdByName, which may create an entity early and write its id into the ID column.
Imports Aspose.Cells
Imports Sydatra.Core.Extensions
Imports Sydatra.Data
Imports Sydatra.Data.Entities
Imports LorroZa.Core
Imports LorroZa.Core.Processes
Imports LorroZa.Core.Security
Imports LorroZa.Core.Tags
Imports LorroZa.Server.DataLoader.Loaders
Imports System.Diagnostics

Namespace Loaders
    Friend NotInheritable Class EntityLoader
        Inherits ExtLoader

        ''' <summary>
        ''' Fixed leading columns: column 0 holds the entity id and column 1 its name; every column
        ''' from Optional1 on is interpreted by its header.
        ''' </summary>
        Private Enum Column
            ID = 0
            Name = 1
            Optional1 = 2
        End Enum

        ''' <summary>
        ''' Kind of each optional column as decided by ValidateHeaders; a column stays Ignore when
        ''' its header is empty or fails validation, and ImportRow does nothing for it.
        ''' </summary>
        Private Enum ColumnType
            Ignore
            ACL
            Description
            Extension
            Icon
            Parent
            Process
            Tags
        End Enum

        ''' <summary>
        ''' Backing field for TargetType, which loads it lazily.
        ''' </summary>
        Private _targetType As EntityType

        ''' <summary>
        ''' Row to id of an entity created during this run, consulted by GetEntityId when the row's
        ''' ID cell yields no value.
        ''' </summary>
        Private ReadOnly EntityIDs As Dictionary(Of Integer, Integer)
        ''' <summary>
        ''' Case-insensitive count of rows carrying each name, filled once by InitEntityNames.
        ''' </summary>
        Private ReadOnly EntityNames As Dictionary(Of String, Integer)
        ''' <summary>
        ''' Case-insensitive name to row; with duplicate names a later row overwrites an earlier
        ''' one, so name lookups resolve to the last row carrying that name.
        ''' </summary>
        Private ReadOnly EntityNameRows As Dictionary(Of String, Integer)
        Private ReadOnly ColumnTypes As Dictionary(Of Integer, ColumnType)
        ''' <summary>
        ''' Column to the ACL rule parsed from its header, read by ImportACL for every cell in that
        ''' column.
        ''' </summary>
        Private ReadOnly ACLMap As Dictionary(Of Integer, EntACL)

        Private _TargetName As String
        Friend ReadOnly Property TargetName As String
            Get
                Return _TargetName
            End Get
        End Property

        ''' <summary>
        ''' After being set to Nothing, the next read reloads the type by TargetName; ImportRows
        ''' clears it at the start of each batch so the type is loaded inside that batch's
        ''' DataSession.
        ''' </summary>
        Private Property TargetType As EntityType
            Get
                If _targetType Is Nothing Then
                    _targetType = EntityType.Load(TargetName)
                End If

                Return _targetType
            End Get
            Set(value As EntityType)
                _targetType = value
            End Set
        End Property

        ''' <summary>
        ''' customID names the entity type. The dictionaries are created before InitEntityNames
        ''' fills them, and the loader is added to the task cache before its names are.
        ''' </summary>
        Friend Sub New(task As DataLoaderTask, worksheet As Worksheet, customID As String)
            MyBase.New(task, worksheet)

            EntityIDs = New Dictionary(Of Integer, Integer)
            EntityNames = New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
            EntityNameRows = New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
            ColumnTypes = New Dictionary(Of Integer, ColumnType)
            ACLMap = New Dictionary(Of Integer, EntACL)

            Me._TargetName = customID
            task.Cache.AddEntityLoader(Me)

            InitEntityNames()
        End Sub

        ''' <summary>
        ''' For example, with 250 data rows and a batch size of 100, batches cover rows 1–100,
        ''' 101–200 and 201–250, with Math.Min capping the last extent at MaxDataRow. PutValues runs
        ''' after each batch's session has closed, writing out the cell values that batch recorded.
        ''' </summary>
        Protected Overrides Sub OnImport()
            Dim sw = Stopwatch.StartNew()

            For offset As Integer = 1 To MaxDataRow Step ROWS_PER_TX
                Dim extent = Math.Min(MaxDataRow, offset + ROWS_PER_TX - 1)
                Using New DataSession()
                    ImportRows(offset, extent, sw)
                End Using
                PutValues()
            Next

            ' The count is MaxDataRow, which includes rows skipped for having no name.
            Task.LogInfo("Processed {0} entities.", MaxDataRow)
        End Sub

        Private Sub ImportRows(row1 As Integer, row2 As Integer, sw As Stopwatch)
            TargetType = Nothing

            For row As Integer = row1 To row2
                ImportRow(row)
                FlushDAOs()

                ' The stopwatch is shared across batches, so progress is logged at most about once
                ' a second overall rather than once per batch.
                If sw.ElapsedMilliseconds >= 1000L Then
                    Task.LogInfo("Processed {0} entities ...", row)
                    sw.Restart()
                End If
            Next
        End Sub

        ''' <summary>
        ''' A row with no name is skipped. If GetEntityId finds an id, the existing entity is loaded
        ''' and renamed to the cell's name; otherwise a new entity is created and its id recorded
        ''' for the row, so later lookups by name reuse it.
        ''' </summary>
        Private Sub ImportRow(row As Integer)
            Dim enname = GetString(row, Column.Name, True)
            If enname Is Nothing Then
                Return
            End If

            Dim entid = GetEntityId(row)
            Dim ent As EntityBase
            If entid IsNot Nothing Then
                ent = EntityBase.Load(entid.Value)
                ent.Name = enname
            Else
                ent = TargetType.CreateEntity(enname)
                SetEntityId(row, ent.Id)
            End If

            ' Columns missing from ColumnTypes or marked Ignore fall through the Select with no
            ' effect.
            For col As Integer = Column.Optional1 To MaxDataColumn
                Dim colType = ColumnType.Ignore
                If Not ColumnTypes.TryGetValue(col, colType) Then
                    Continue For
                End If

                Select Case colType
                    Case ColumnType.ACL
                        ImportACL(row, col, ent)

                    Case ColumnType.Description
                        ImportDescription(row, col, ent)

                    Case ColumnType.Extension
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
            Next
        End Sub

        ''' <summary>
        ''' Add leaves an identity that is already on the ACL untouched, keeping its existing
        ''' permissions, while replace calls Add without that check. Any other action leaves the ACL
        ''' unchanged.
        ''' </summary>
        Private Sub ImportACL(row As Integer, col As Integer, ent As EntityBase)
            Dim action As String = GetAction(row, col, ACTION_IGNORE)
            If action Is Nothing Then
                Return
            End If

            ' An entry exists for every ACL column, because ValidateACLHeader stores the rule
            ' before marking the column ACL.
            Dim rule = ACLMap(col)
            Dim ident = rule.GetIdentity(Task.Cache)
            Select Case action.ToLower()
                Case ACTION_ADD
                    If Not ent.ACL.Contains(ident) Then
                        ent.ACL.Add(ident, rule.Allow, rule.Deny)
                    End If

                Case ACTION_REMOVE
                    ent.ACL.Remove(ident)

                Case ACTION_REPLACE
                    ent.ACL.Add(ident, rule.Allow, rule.Deny)

            End Select
        End Sub

        ''' <summary>
        ''' Any cell text other than the remove action becomes the description verbatim; remove
        ''' clears it.
        ''' </summary>
        Private Sub ImportDescription(row As Integer, col As Integer, ent As EntityBase)
            Dim action As String = GetAction(row, col, ACTION_IGNORE)
            If action Is Nothing Then
                Return
            End If

            Select Case action.ToLower()
                Case ACTION_REMOVE
                    ent.Description = Nothing

                Case Else
                    ent.Description = action

            End Select
        End Sub

        ''' <summary>
        ''' Same rule as ImportDescription: remove clears the icon and any other text is stored as
        ''' the icon.
        ''' </summary>
        Private Sub ImportIcon(row As Integer, col As Integer, ent As EntityBase)
            Dim action As String = GetAction(row, col, ACTION_IGNORE)
            If action Is Nothing Then
                Return
            End If

            Select Case action.ToLower()
                Case ACTION_REMOVE
                    ent.Icon = Nothing

                Case Else
                    ent.Icon = action

            End Select
        End Sub

        ''' <summary>
        ''' Remove detaches the entity from its parent. Any other text is parsed as an EntRef and
        ''' resolved through the task cache, so the parent may come from another loader in the same
        ''' task.
        ''' </summary>
        Private Sub ImportParent(row As Integer, col As Integer, ent As EntityBase)
            Dim action As String = GetAction(row, col, ACTION_IGNORE)
            If action Is Nothing Then
                Return
            End If

            Select Case action.ToLower()
                Case ACTION_REMOVE
                    ent.SetParent(Nothing)

                Case Else
                    Dim entref = Loaders.EntRef.Parse(action)
                    Dim parent = Task.Cache.GetEntityByRef(entref)

                    ent.SetParent(parent)

                    ' The cell is rewritten in a normalized form; for a parent named Europe with
                    ' id 42 it becomes "Europe {42}", which EntRef.Parse reads through its id
                    ' pattern on a later run. The doubled braces produce literal braces.
                    PutValue(row, col, String.Format("{0} {{{1}}}", parent.Name, parent.Id))

            End Select
        End Sub

        ''' <summary>
        ''' A process is assigned only to entities that have none, so import never changes an
        ''' existing process. The cell holds "stage:status", the format ValidateProcess checks.
        ''' </summary>
        Private Sub ImportProcess(row As Integer, col As Integer, ent As EntityBase)
            If ent.Process IsNot Nothing Then
                Return
            End If

            Dim pstr = GetString(row, col, True)
            If String.IsNullOrWhiteSpace(pstr) Then
                Return
            End If

            Dim parts = pstr.Split(":"c)
            Dim pstage = ProcessStage.Load(parts(0))
            Dim pstatus = ProcessStatus.Load(parts(1))

            ent.AssignProcess(pstage, pstatus)
        End Sub

        ''' <summary>
        ''' Cell holds comma-separated tags; a leading "-" removes the tag and anything else adds
        ''' it, so "red,-blue" adds red and removes blue.
        ''' </summary>
        Private Sub ImportTags(row As Integer, col As Integer, ent As EntityBase)
            Dim action = GetAction(row, col, ACTION_IGNORE)
            If action Is Nothing Then
                Return
            End If

            For Each tag In action.Splitter(","c)
                If tag.StartsWith("-") Then
                    ent.Tags.Remove(tag.Substring(1))
                Else
                    ent.Tags.Add(tag)
                End If
            Next
        End Sub

        ''' <summary>
        ''' Headers come first because ValidateData only checks the columns that ValidateHeaders
        ''' mapped in ColumnTypes.
        ''' </summary>
        Protected Overrides Sub OnValidate()
            Using New DataSession()
                ValidateHeaders()
                ValidateData()
            End Using
        End Sub

        ''' <summary>
        ''' Each optional column is reset to Ignore before its header is examined, so a header that
        ''' fails validation leaves its column ignored. Fixed keywords are matched
        ''' case-insensitively; any other header goes to the string overload.
        ''' </summary>
        Private Sub ValidateHeaders()
            For col As Integer = Column.Optional1 To MaxDataColumn
                ColumnTypes(col) = ColumnType.Ignore
                Dim header As String = GetHeader(col)
                If header Is Nothing Then
                    Continue For
                End If

                Select Case header.ToLower()
                    Case "description"
                        ValidateHeader(col, ColumnType.Description)

                    Case "icon"
                        ValidateHeader(col, ColumnType.Icon)

                    Case "parent"
                        ValidateHeader(col, ColumnType.Parent)

                    Case "process"
                        ValidateHeader(col, ColumnType.Process)

                    Case "tags"
                        ValidateHeader(col, ColumnType.Tags)

                    Case Else
                        ValidateHeader(col, header)

                End Select
            Next

            ' Entity types that are not root need a parent column; the error is reported on row 0,
            ' the header row.
            If (Not ColumnTypes.Values.Contains(ColumnType.Parent)) AndAlso
                    Not TargetType.IsRoot Then
                AddError(0, Column.Name, "Parent column required!")
            End If
        End Sub

        ''' <summary>
        ''' The first column of a kind wins; later duplicates are reported and stay Ignore.
        ''' </summary>
        Private Sub ValidateHeader(col As Integer, colType As ColumnType)
            If ColumnTypes.Values.Contains(colType) Then
                AddError(0, col, "Only one '{0}' column is allowed!", colType.ToString())
                Return
            End If

            ColumnTypes(col) = colType
        End Sub

        ''' <summary>
        ''' A header "name=value" names its kind explicitly. Without '=', the text before the first
        ''' ':' is looked up as a group or user: "Editors:rw" becomes an ACL column if Editors is a
        ''' known group, while "Color" becomes an extension column. Because pos must exceed 0, a
        ''' header starting with '=' takes the no-name path.
        ''' </summary>
        Private Sub ValidateHeader(col As Integer, header As String)
            Dim name As String
            Dim value As String
            Dim pos = header.IndexOf("="c)
            If pos > 0 Then
                name = header.Substring(0, pos).Trim()
                value = header.Substring(pos + 1).Trim()
            Else
                name = "ext"
                value = header

                Dim ident = value.Split(":"c)(0).Trim()
                If Task.Cache.IsGroup(ident) OrElse
                        Task.Cache.IsUser(ident) Then
                    name = "acl"
                End If
            End If

            Select Case name.ToLower()
                Case "acl"
                    ValidateACLHeader(col, value)

                Case "ext", "extension"
                    ' The column becomes Extension only when ValidateExtensionHeader accepts it.
                    If Not ValidateExtensionHeader(col, value, False) Then
                        Return
                    End If

                    ColumnTypes(col) = ColumnType.Extension

                Case Else
                    AddError(0, col, "Unrecognized header!")

            End Select
        End Sub

        ''' <summary>
        ''' The rule has the form "identity:allow:deny", where allow and deny are optional and
        ''' default to 0, and each is converted by EntACL.ToPermissions. Groups are checked before
        ''' users, so a name that is both is treated as a group.
        ''' </summary>
        Private Sub ValidateACLHeader(col As Integer, idstr As String)
            If Not TargetType.IsSecurable Then
                AddError(0, col, "{0} is not Securable!", TargetType.CustomId)
                Return
            End If

            If String.IsNullOrWhiteSpace(idstr) Then
                AddError(0, col, "ACL rule required!")
                Return
            End If

            Dim parts = idstr.Split(":"c)

            Dim ident = parts(0).Trim()
            Dim isGrp As Boolean = False
            If Task.Cache.IsGroup(ident) Then
                isGrp = True
            ElseIf Not Task.Cache.IsUser(ident) Then
                AddError(0, col, "Identity not found!")
                Return
            End If

            Dim allow = 0
            Dim deny = 0

            If parts.Length > 1 Then
                allow = EntACL.ToPermissions(Me, col, parts(1))
            End If

            If parts.Length > 2 Then
                deny = EntACL.ToPermissions(Me, col, parts(2))
            End If

            ACLMap(col) = New EntACL(ident, isGrp, allow, deny)
            ColumnTypes(col) = ColumnType.ACL
        End Sub

        ''' <summary>
        ''' Every row with a name is checked; the name is limited to 255 characters. An id that
        ''' loads no entity is reported against column 0, the ID column.
        ''' </summary>
        Private Sub ValidateData()
            For row As Integer = 1 To MaxDataRow
                Dim enname = GetString(row, Column.Name, "Entity Name", 255, False)
                If enname Is Nothing Then
                    Continue For
                End If

                ' Stays Nothing for rows without an id, which ValidateParent uses to require a
                ' parent for new entities.
                Dim ent As EntityBase = Nothing

                Dim entid = GetEntityId(row)
                If entid IsNot Nothing Then
                    ent = EntityBase.Load(entid.Value)
                    If ent Is Nothing Then
                        AddError(row, 0, "Entity not found!")
                    End If
                End If

                For col As Integer = Column.Optional1 To MaxDataColumn
                    Dim colType As ColumnType = ColumnType.Ignore
                    If Not ColumnTypes.TryGetValue(col, colType) Then
                        Continue For
                    End If

                    Select Case colType
                        Case ColumnType.ACL
                            ValidateACL(row, col)

                        Case ColumnType.Description
                            ValidateDescription(row, col)

                        Case ColumnType.Extension
                            ValidateExtension(row, col)

                        Case ColumnType.Icon
                            ValidateIcon(row, col)

                        Case ColumnType.Parent
                            ValidateParent(row, col, ent)

                        Case ColumnType.Process
                            ValidateProcess(row, col)

                        Case ColumnType.Tags
                            ValidateTags(row, col)

                    End Select
                Next
            Next
        End Sub

        Private Sub ValidateACL(row As Integer, col As Integer)
            Dim action As String = GetAction(row, col, ACTION_IGNORE, ACTION_ADD, ACTION_REMOVE, ACTION_REPLACE)
            If action Is Nothing Then
                Return
            End If

            AddError(row, col, "Unrecognized action!")
        End Sub

        ''' <summary>
        ''' Descriptions are limited to 1000 characters.
        ''' </summary>
        Private Sub ValidateDescription(row As Integer, col As Integer)
            GetString(row, col, "Entity Description", 1000, False)
        End Sub

        Private Sub ValidateIcon(row As Integer, col As Integer)
            ' Icons are limited to 50 characters.
            GetString(row, col, "Entity Icon", 50, False)
        End Sub

        ''' <summary>
        ''' An empty cell counts as ignore, which keeps an existing entity's parent, but a new row
        ''' of a non-root type must name one. Remove is accepted only for root types, and bracketed
        ''' text is rejected as an action. Any other text must be a valid entity reference whose
        ''' type, taken from the explicit type or from the entity loaded by id, lists TargetType
        ''' among its Links.
        ''' </summary>
        Private Sub ValidateParent(row As Integer, col As Integer, ent As EntityBase)
            Dim action As String = GetAction(row, col)
            If action Is Nothing Then
                action = ACTION_IGNORE
            End If

            Select Case action.ToLower()
                Case ACTION_IGNORE
                    If ent Is Nothing AndAlso Not TargetType.IsRoot Then
                        AddError(row, col, "Parent is required!")
                    End If

                Case ACTION_REMOVE
                    If Not TargetType.IsRoot Then
                        AddError(row, col, "Parent is required!")
                    End If

                Case Else
                    If action.StartsWith("[") AndAlso
                            action.EndsWith("]") Then
                        AddError(row, col, "Unrecognized action!")
                        Return
                    End If

                    Dim entref = ValidateEntRef(row, col, action)
                    If Not entref.IsValid Then
                        Return
                    End If

                    Dim type As EntityType = Nothing
                    If entref.Type IsNot Nothing Then
                        type = EntityType.Load(entref.Type)
                    ElseIf entref.Id IsNot Nothing Then
                        type = EntityBase.Load(entref.Id.Value).Type
                    End If
                    If type Is Nothing Then
                        AddError(row, col, "Cannot determine Entity Type of parent!")
                        Return
                    End If
                    If Not type.Links.Contains(TargetType) Then
                        AddError(row, col, "Entity Type '{0}' does not support '{1}' children!", type.CustomId, TargetType.CustomId)
                        Return
                    End If

            End Select
        End Sub

        ''' <summary>
        ''' The cell must hold exactly one ':' separating a stage from a status. Both must exist,
        ''' the stage's process must belong to the target entity type, and the status must come from
        ''' the same process.
        ''' </summary>
        Private Sub ValidateProcess(row As Integer, col As Integer)
            Dim pstr = GetString(row, col, True)
            If pstr Is Nothing Then
                Return
            End If

            Dim parts = pstr.Split(":"c)
            If parts.Length <> 2 Then
                AddError(row, col, "Invalid Process Stage/Status format!")
                Return
            End If

            Dim pstage = ProcessStage.Load(parts(0))
            Dim pstatus = ProcessStatus.Load(parts(1))
            If pstage Is Nothing Then
                AddError(row, col, "Process Stage not found!")
                Return
            End If
            If pstatus Is Nothing Then
                AddError(row, col, "Process Status not found!")
                Return
            End If

            If pstage.Process.EntityType.Id <> TargetType.Id Then
                AddError(row, col, "Process Stage must be from a '{0}' Process!", TargetType.CustomId)
                Return
            End If

            If pstatus IsNot Nothing AndAlso
                    pstage.Process.Id <> pstatus.Process.Id Then
                AddError(row, col, "Process Stage and Status must be from the same Process!")
                Return
            End If
        End Sub

        ''' <summary>
        ''' A leading "-" is stripped before lookup, so tags named for removal must also be defined;
        ''' a lone "-" is checked as it stands. Undefined tags are reported together in sorted
        ''' order.
        ''' </summary>
        Private Sub ValidateTags(row As Integer, col As Integer)
            Dim tstr = GetString(row, col, True)
            If tstr Is Nothing Then
                Return
            End If

            Dim unfTags As New TagSet
            Dim allTags = Task.Cache.GetTags()
            For Each tag As String In tstr.Splitter(","c)
                If tag.StartsWith("-") AndAlso
                        tag.Length > 1 Then
                    tag = tag.Substring(1)
                End If

                If Not allTags.Contains(tag) Then
                    unfTags.Add(tag)
                End If
            Next

            If unfTags.Count > 0 Then
                AddError(row, col, "Undefined tags: {0}",
                         String.Join(",", unfTags.OrderBy(Function(n) n)))
            End If
        End Sub

        ''' <summary>
        ''' Runs from the constructor, before validation. Each named row increments its name's
        ''' count, becomes that name's row, and is registered with the task cache under TargetName,
        ''' once per occurrence for duplicate names.
        ''' </summary>
        Private Sub InitEntityNames()
            For row As Integer = 1 To MaxDataRow
                Dim enname = GetString(row, Column.Name, True)
                If enname Is Nothing Then
                    Continue For
                End If

                Dim count As Integer = 0
                EntityNames.TryGetValue(enname, count)
                EntityNames(enname) = count + 1
                EntityNameRows(enname) = row

                Task.Cache.AddEntity(enname, TargetName)
            Next
        End Sub

        ''' <summary>
        ''' Resolves a name to the entity on its last row. If that row has no id yet, the entity is
        ''' created now and its id stored, so ImportRow later loads it instead of creating a second
        ''' one. Returns Nothing when no row carries the name.
        ''' </summary>
        Friend Function GetEntity(name As String) As EntityBase
            Dim row As Integer = 0
            If EntityNameRows.TryGetValue(name, row) Then
                Dim entid = GetEntityId(row)
                If entid IsNot Nothing Then
                    Return EntityBase.Load(entid.Value)
                End If

                Dim ent = TargetType.CreateEntity(name)
                SetEntityId(row, ent.Id)

                Return ent
            End If

            Return Nothing
        End Function

        ''' <summary>
        ''' Returns how many rows carry the name, and 0 when none do.
        ''' </summary>
        Friend Function GetEntityCountByName(name As String) As Integer
            Dim count As Integer = 0
            EntityNames.TryGetValue(name, count)

            Return count
        End Function

        ''' <summary>
        ''' Returns Nothing both when no row carries the name and when that row has no id yet.
        ''' </summary>
        Friend Function GetEntityIdByName(name As String) As Integer?
            Dim row As Integer = 0
            If EntityNameRows.TryGetValue(name, row) Then
                Return GetEntityId(row)
            End If

            Return Nothing
        End Function

        ''' <summary>
        ''' The ID cell takes precedence over ids assigned during this run; when neither has a value
        ''' the result is Nothing.
        ''' </summary>
        Private Function GetEntityId(row As Integer) As Integer?
            Dim entid = GetInt(row, Column.ID, Nothing)
            If entid IsNot Nothing Then
                Return entid
            End If

            Dim id As Integer = 0
            If EntityIDs.TryGetValue(row, id) Then
                Return id
            End If

            Return entid
        End Function

        ''' <summary>
        ''' Records the id in memory for GetEntityId and writes it to the row's ID cell.
        ''' </summary>
        Private Sub SetEntityId(row As Integer, id As Integer)
            EntityIDs(row) = id
            PutValue(row, Column.ID, id)
        End Sub
    End Class

    ''' <summary>
    ''' Cell reference to an entity: a name, optionally followed by an id or an entity type in
    ''' braces.
    ''' </summary>
    Friend NotInheritable Class EntRef
        Friend Property Id As Integer?
        Friend Property Name As String
        Friend Property Type As String
        Friend Property IsValid As Boolean

        Private Sub New(id As Integer, name As String)
            Me.Id = id
            Me.Name = name
        End Sub
        Private Sub New(name As String, Optional type As String = Nothing)
            Me.Name = name
            Me.Type = type
        End Sub

        ''' <summary>
        ''' RexID matches a trailing "{digits}", so "Paris {17}" yields name Paris and id 17.
        ''' RexType matches a trailing identifier, so "Paris {City}" yields name Paris and type
        ''' City; its first character cannot be a digit, so the two patterns never both match.
        ''' </summary>
        Private Shared ReadOnly RexID As New Text.RegularExpressions.Regex("(.*){([0-9]+)}$")
        Private Shared ReadOnly RexType As New Text.RegularExpressions.Regex("(.*){([A-Za-z_\-\.][A-Za-z0-9_\-\.]*)}$")

        Friend Shared Function Parse(str As String) As EntRef
            Dim m = RexID.Match(str)
            If m.Success Then
                Dim name = m.Groups(1).Value.Trim()
                ' A blank name becomes Nothing, so "{17}" alone yields a reference by id only.
                If String.IsNullOrWhiteSpace(name) Then
                    name = Nothing
                End If
                ' Integer.Parse throws OverflowException for a digit run beyond the Int32 range.
                Dim id = Integer.Parse(m.Groups(2).Value.Trim())

                Return New EntRef(id, name)
            End If

            m = RexType.Match(str)
            If m.Success Then
                Dim name = m.Groups(1).Value.Trim()
                If String.IsNullOrWhiteSpace(name) Then
                    name = Nothing
                End If
                Dim type = m.Groups(2).Value.Trim()
                If String.IsNullOrWhiteSpace(type) Then
                    type = Nothing
                End If

                Return New EntRef(name, type)
            End If

            ' Text without a trailing braced part is kept whole as the name, with no id or type.
            Return New EntRef(str)
        End Function
    End Class
End Namespace
