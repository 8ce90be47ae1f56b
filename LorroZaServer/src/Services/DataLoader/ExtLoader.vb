' Loads custom extension column values from worksheet cells onto entities, validating first and
' importing afterwards. Header validation maps each sheet column to an extension column id and,
' for list columns, to a lookup from item text to item id. ImportExtension later reads both maps,
' so the headers must be validated on the same loader instance before import. Imported values are
' held in one ExtensionDAO per extension, entity and row id, and are written only when FlushDAO or
' FlushDAOs runs. EntRef parses entity references written as a bare name, as name {id}, or as name
' {type}.
Imports System.Text.RegularExpressions

Imports Aspose.Cells

Imports Sydatra.Core
Imports Sydatra.Core.Internals

Imports LorroZa.Core
Imports LorroZa.Core.Extensions

Namespace Services.DataLoader

    Friend NotInheritable Class EntRef

        ''' <summary>
        ''' Matches text ending in a brace-wrapped run of digits. Group 1 is everything before the
        ''' braces and group 2 is the digits, so "Acme {42}" gives "Acme " and "42".
        ''' </summary>
        Private Shared ReadOnly RexID As New Regex("(.*){([0-9]+)}$")
        ''' <summary>
        ''' Matches text ending in a brace-wrapped identifier that starts with a letter, underscore,
        ''' hyphen or dot. Parse tries RexID first, so "{42}" never reaches this pattern. "Acme
        ''' {Company}" yields name "Acme" and type "Company".
        ''' </summary>
        Private Shared ReadOnly RexType As New Regex("(.*){([A-Za-z_\-\.][A-Za-z0-9_\-\.]*)}$")

        ''' <summary>
        ''' Set by Parse only for the numeric form; ValidateEntRef may fill it later from a name
        ''' lookup.
        ''' </summary>
        Friend Property Id As Int32?
        Friend Property Name As String
        Friend Property Type As String
        ''' <summary>
        ''' Parse leaves this False; only ValidateEntRef sets it, once the reference has resolved.
        ''' </summary>
        Friend Property IsValid As Boolean

        Private Sub New(id As Int32, name As String)
            Me.Id = id : Me.Name = name
        End Sub
        Private Sub New(name As String, Optional type As String = Nothing)
            Me.Name = name : Me.Type = type
        End Sub

        ''' <summary>
        ''' Tries the numeric-id form first, then the type form, and otherwise uses the whole string
        ''' as the name. Parts that are blank after trimming become Nothing, so "{7}" gives Id 7
        ''' with no name. A digit run beyond Int32 range, such as "{99999999999}", makes Int32.Parse
        ''' throw OverflowException.
        ''' </summary>
        Friend Shared Function Parse(str As String) As EntRef
            Dim match As Match = RexID.Match(str)
            If (match.Success) Then
                Dim name = match.Groups(1).Value.Trim : If (String.IsNullOrWhiteSpace(name)) Then name = Nothing
                Dim id = Int32.Parse(match.Groups(2).Value.Trim)
                Return New EntRef(id, name)
            Else
                match = RexType.Match(str)
                If (match.Success) Then
                    Dim name = match.Groups(1).Value.Trim : If (String.IsNullOrWhiteSpace(name)) Then name = Nothing
                    Dim type = match.Groups(2).Value.Trim : If (String.IsNullOrWhiteSpace(type)) Then type = Nothing
                    Return New EntRef(name, type)
                Else
                    ' The fallback keeps the string untrimmed and leaves Type as Nothing.
                    Return New EntRef(str)
                End If
            End If
        End Function

    End Class

    Friend MustInherit Class ExtLoader : Inherits DataLoaderBase

        ''' <summary>
        ''' Keyed "extId/entId/rowId". Every flush empties it, so buffered values never carry over
        ''' from one flush to the next.
        ''' </summary>
        Private ExtDAOs As New Dictionary(Of String, ExtensionDAO)

        ''' <summary>
        ''' Maps a sheet column index to an extension column id and is filled only by
        ''' ValidateExtensionHeader. ImportExtension indexes it directly, so a non-empty cell under
        ''' a column with no mapping throws KeyNotFoundException.
        ''' </summary>
        Private ReadOnly ExtensionMap As New Dictionary(Of Int32, Int32)
        ''' <summary>
        ''' For each list column, maps item text to item id using the dictionary supplied by the
        ''' task cache. Every lookup is an exact key match.
        ''' </summary>
        Private ReadOnly ListItemMap As New Dictionary(Of Int32, Dictionary(Of String, Int32))
        ''' <summary>
        ''' Holds the first list extension accepted in list mode; later list headers must name the
        ''' same extension.
        ''' </summary>
        Private ListExtensionId As Int32?

#Region "Initializers"

        Protected Sub New(ByVal task As DataLoaderTask, worksheet As Worksheet)
            MyBase.New(task, worksheet)
        End Sub

#End Region

#Region "EntityLoader"

        ''' <summary>
        ''' Assumes the cell already passed ValidateExtension: CBool, CDate, CDec, CInt, CLng and
        ''' the list lookups throw on bad text rather than adding errors. Clear writes Nothing into
        ''' the DAO. The rowId, default 0, is part of the DAO key, so different rows of one
        ''' extension get separate DAOs.
        ''' </summary>
        Protected Sub ImportExtension(row As Int32, col As Int32, entId As Int32, Optional rowId As Int32 = 0)

            Dim action = GetString(row, col, True)
            If (action IsNot Nothing) Then
                Dim xcol = ExtensionColumn.Load(ExtensionMap(col))
                Dim val As Object = Nothing
                ' The text is lowercased only to compare it against the keywords; the conversions
                ' below use the raw cell text.
                Select Case action.ToLower
                    Case ACTION_CLEAR
                        GetDAO(xcol.Extension, entId, rowId).SetObject(xcol, Nothing)
                        Exit Sub
                    Case ACTION_IGNORE
                        Exit Sub
                    Case Else
                        ' A column class not listed here leaves val as Nothing, which is then
                        ' written the same way as a clear.
                        Select Case xcol.ColumnClass
                            Case "BooleanColumn"
                                val = CBool(action)
                            Case "DateTimeColumn"
                                val = CDate(action)
                            Case "DecimalColumn"
                                val = CDec(action)
                            Case "Int32Column"
                                val = CInt(action)
                            Case "Int64Column"
                                val = CLng(action)
                            Case "StringColumn"
                                val = action
                            Case "SingleSelectListColumn"
                                ' An exact text match is required; an item missing from the map
                                ' throws KeyNotFoundException.
                                val = ListItemMap(col)(action)
                            Case "MultiSelectListColumn"
                                val = ImportMSL(row, col, action)
                            Case "EntityColumn"
                                ' Besides returning the id, ImportEntRef rewrites the cell in its
                                ' normalized form.
                                val = ImportEntRef(row, col, action)
                            Case "UserColumn"
                                val = Task.Cache.GetUserID(action)
                        End Select
                        GetDAO(xcol.Extension, entId, rowId).SetObject(xcol, val)
                End Select
            End If

        End Sub
        ''' <summary>
        ''' Splits on commas without trimming, so "A, B" looks up "A" and " B". Ids come back in
        ''' cell order, and duplicates are kept.
        ''' </summary>
        Private Function ImportMSL(row As Int32, col As Int32, str As String) As List(Of Int32)

            Dim ids As New List(Of Int32)
            Dim items = str.Split(CChar(","))
            For Each item In items
                ids.Add(ListItemMap(col)(item))
            Next
            Return ids

        End Function
        ''' <summary>
        ''' Resolves the reference through the task cache and writes "Name {Id}" back into the cell.
        ''' The doubled braces in the format are literal braces, so "Acme" resolving to entity 42
        ''' becomes "Acme {42}" and parses as the numeric form on a later run.
        ''' </summary>
        Protected Function ImportEntRef(row As Int32, col As Int32, str As String) As Int32

            Dim entRef = EntRef.Parse(str)
            Dim ent = Task.Cache.GetEntityByRef(entRef)
            PutValue(row, col, String.Format("{0} {{{1}}}", ent.Name, ent.Id))
            Return ent.Id

        End Function

        ''' <summary>
        ''' Flushes only the first buffered DAO in dictionary order and writes its RowId into the
        ''' given cell. Any other buffered DAOs are discarded without being flushed. The buffer is
        ''' cleared before Flush, so it is already empty if Flush throws.
        ''' </summary>
        Protected Sub FlushDAO(row As Int32, col As Int32)

            Dim xdao = ExtDAOs.Values.FirstOrDefault()
            If (xdao IsNot Nothing) Then
                ExtDAOs.Clear()
                xdao.Flush()
                PutValue(row, col, xdao.RowId)
            End If

        End Sub
        ''' <summary>
        ''' Clearing happens after the loop, so if a Flush throws, the buffer still holds every DAO,
        ''' including any already flushed.
        ''' </summary>
        Protected Sub FlushDAOs()

            For Each xdao In ExtDAOs.Values
                xdao.Flush()
            Next
            ExtDAOs.Clear()

        End Sub
        ''' <summary>
        ''' Returns the one DAO for an extension, entity and row id, creating it on first use; key
        ''' "5/42/0" covers extension 5, entity 42 and row 0. Several sheet columns of the same
        ''' extension in one row share this DAO and flush together.
        ''' </summary>
        Private Function GetDAO(ext As Extension, entId As Int32, rowId As Int32) As ExtensionDAO

            Dim xdao As ExtensionDAO = Nothing
            Dim key = String.Format("{0}/{1}/{2}", ext.Id, entId, rowId)
            If (Not ExtDAOs.TryGetValue(key, xdao)) Then
                xdao = New ExtensionDAO(ext, entId, rowId)
                ExtDAOs(key) = xdao
            End If
            Return xdao

        End Function

#End Region

#Region "Validator"

        ''' <summary>
        ''' The header must be two custom ids separated by a colon, extension then column; "EXT:COL"
        ''' passes, while "a:b:c" or text without a colon fails. Errors are reported at row 0. In
        ''' list mode the extension must be a list, and every list header must name the same
        ''' extension; otherwise list extensions are rejected. The result is True only when the
        ''' column mapping was recorded.
        ''' </summary>
        Protected Function ValidateExtensionHeader(col As Int32, idstr As String, Optional list As Boolean = False) As Boolean

            If String.IsNullOrWhiteSpace(idstr) Then
                AddError(0, col, "Extension/Column Custom IDs required!")
                Return False
            End If
            Dim parts = idstr.Split(CChar(":"))
            If (parts.Length <> 2) Then
                AddError(0, col, "Invalid Extension/Column format!")
                Return False
            End If
            Dim xcol = ExtensionColumn.Load(parts(0), parts(1))
            If xcol Is Nothing Then
                AddError(0, col, "Extension Column {0} not found!", idstr)
                Return False
            End If
            If Not list Then
                If xcol.Extension.IsList Then
                    AddError(0, col, "List Extensions are not allowed!")
                    Return False
                End If
            Else
                If Not xcol.Extension.IsList Then
                    AddError(0, col, "List Extension is required!")
                    Return False
                End If
                ' ListExtensionId persists across calls, so the first accepted list header fixes
                ' the extension for the rest of the sheet.
                If ListExtensionId.HasValue Then
                    If ListExtensionId.Value <> xcol.Extension.Id Then
                        AddError(0, col, "Multiple List Extensions are not allowed!")
                        Return False
                    End If
                Else
                    ListExtensionId = xcol.Extension.Id
                End If
            End If
            ' A ListColumn needs a selection list; its item map is cached per sheet column for
            ' both validation and import.
            Dim selcol = TryCast(xcol, ListColumn)
            If selcol IsNot Nothing Then
                If selcol.SelectionList Is Nothing Then
                    AddError(0, col, "List Column {0} has no Selection List!", parts(1))
                    Return False
                End If
                ListItemMap(col) = Task.Cache.GetListItemMap(selcol.SelectionList)
            End If
            ' The mapping is recorded only after every check passes. Cells under a rejected header
            ' are skipped by ValidateExtension because its TryGetValue fails.
            ExtensionMap(col) = xcol.Id
            Return True

        End Function

        ''' <summary>
        ''' The clear and ignore keywords are handed to GetAction; any other bracketed text is
        ''' reported as an unknown action. Columns with no mapping are skipped without an error,
        ''' since their header already produced one or was empty.
        ''' </summary>
        Protected Sub ValidateExtension(row As Int32, col As Int32)

            Dim action = GetAction(row, col, {ACTION_CLEAR, ACTION_IGNORE})
            If (action IsNot Nothing) Then
                If (action.StartsWith("[") AndAlso action.EndsWith("]")) Then
                    AddError(row, col, "Unrecognized action!")
                    Exit Sub
                End If
                Dim xid = 0
                If ExtensionMap.TryGetValue(col, xid) Then
                    Dim xcol = ExtensionColumn.Load(xid)
                    Select Case xcol.ColumnClass
                        Case "BooleanColumn"
                            ValidateBoolean(row, col, action, CType(xcol, BooleanColumn))
                        Case "DateTimeColumn"
                            ValidateDate(row, col, action, CType(xcol, DateTimeColumn))
                        Case "DecimalColumn"
                            ValidateDecimal(row, col, action, CType(xcol, DecimalColumn))
                        Case "Int32Column"
                            ValidateInt32(row, col, action, CType(xcol, Int32Column))
                        Case "Int64Column"
                            ValidateInt64(row, col, action, CType(xcol, Int64Column))
                        Case "StringColumn"
                            ValidateString(row, col, action, CType(xcol, StringColumn))
                        Case "SingleSelectListColumn"
                            ValidateSSL(row, col, action)
                        Case "MultiSelectListColumn"
                            ValidateMSL(row, col, action)
                        Case "EntityColumn"
                            ValidateEntRef(row, col, action)
                        Case "UserColumn"
                            ValidateUserRef(row, col, action)
                        Case Else
                            AddError(row, col, "Unrecognized Column Type: {0}", xcol.ColumnClass)
                    End Select
                End If
            End If

        End Sub
        Private Sub ValidateBoolean(row As Int32, col As Int32, str As String, xcol As BooleanColumn)

            Dim res = False
            If Not Boolean.TryParse(str, res) Then
                AddError(row, col, "Not a valid boolean!")
            End If

        End Sub
        Private Sub ValidateDate(row As Int32, col As Int32, str As String, xcol As DateTimeColumn)

            ' The column's own Min/Max override the absolute limits. At most one range error is
            ' reported, and the before-check wins.
            Dim value = Date.MinValue
            If Not Date.TryParse(str, value) Then
                AddError(row, col, "Not a valid date/time!")
            Else
                Dim minDate = If(xcol.Min, xcol.AbsoluteMin).ToDateTime(Nothing)
                Dim maxDate = If(xcol.Max, xcol.AbsoluteMax).ToDateTime(Nothing)
                If value < minDate Then
                    AddError(row, col, "Must not be before {0}!", minDate)
                ElseIf value > maxDate Then
                    AddError(row, col, "Must not be after {0}!", maxDate)
                End If
            End If

        End Sub
        Private Sub ValidateDecimal(row As Int32, col As Int32, str As String, xcol As DecimalColumn)

            ' Converting to the column's precision and scale throws SqlTruncateException when the
            ' value does not fit. That adds an error but does not stop the range check, which then
            ' uses the value as parsed.
            Dim val As Decimal = Nothing
            If Not Decimal.TryParse(str, val) Then
                AddError(row, col, "Not a valid decimal!")
            Else
                Try
                    Dim sqldec As New Data.SqlTypes.SqlDecimal(val)
                    sqldec = Data.SqlTypes.SqlDecimal.ConvertToPrecScale(sqldec, xcol.DataSize, xcol.DataScale)
                    val = sqldec.Value
                Catch ex As Data.SqlTypes.SqlTruncateException
                    AddError(row, col, "Must be {0} digits or less, and {1} decimal places or less.", xcol.DataSize, xcol.DataScale)
                End Try
                Dim min = CType(If(xcol.Min, xcol.AbsoluteMin), Decimal?)
                Dim max = CType(If(xcol.Max, xcol.AbsoluteMax), Decimal?)
                If val < min Then
                    AddError(row, col, "Must not be less than {0}!", min)
                ElseIf val > max Then
                    AddError(row, col, "Must not be greater than {0}!", max)
                End If
            End If

        End Sub
        Private Sub ValidateInt32(row As Int32, col As Int32, str As String, xcol As Int32Column)

            ' Text outside the Int32 range, such as "3000000000", fails TryParse and is reported
            ' as not a valid integer rather than as out of range.
            Dim val = 0
            If Not Int32.TryParse(str, val) Then
                AddError(row, col, "Not a valid integer!")
            Else
                Dim min = If(xcol.Min, xcol.AbsoluteMin).ToInt32(Nothing)
                Dim max = If(xcol.Max, xcol.AbsoluteMax).ToInt32(Nothing)
                If val < min Then
                    AddError(row, col, "Must not be less than {0}!", min)
                ElseIf val > max Then
                    AddError(row, col, "Must not be greater than {0}!", max)
                End If
            End If

        End Sub
        Private Sub ValidateInt64(row As Int32, col As Int32, str As String, xcol As Int64Column)

            Dim val As Int64 = 0
            If Not Int64.TryParse(str, val) Then
                AddError(row, col, "Not a valid integer!")
            Else
                Dim min = If(xcol.Min, xcol.AbsoluteMin).ToInt64(Nothing)
                Dim max = If(xcol.Max, xcol.AbsoluteMax).ToInt64(Nothing)
                If val < min Then
                    AddError(row, col, "Must not be less than {0}!", min)
                ElseIf val > max Then
                    AddError(row, col, "Must not be greater than {0}!", max)
                End If
            End If

        End Sub
        Private Sub ValidateString(row As Int32, col As Int32, str As String, xcol As StringColumn)

            ' Length counts UTF-16 characters; the column's Min/Max override the absolute limits.
            Dim min = If(xcol.Min, xcol.AbsoluteMin).ToInt32(Nothing)
            Dim max = If(xcol.Max, xcol.AbsoluteMax).ToInt32(Nothing)
            If str.Length < min Then
                AddError(row, col, "Must contain at least {0} characters!", min)
            ElseIf str.Length > max Then
                AddError(row, col, "Must contain {0} characters or less!", max)
            End If

        End Sub
        Private Sub ValidateSSL(row As Int32, col As Int32, str As String)

            ' The text is matched exactly against the column's item map, without trimming.
            Dim items = ListItemMap(col)
            If Not items.ContainsKey(str) Then
                AddError(row, col, "Selection List Item '{0}' not found!", str)
            End If

        End Sub
        Private Sub ValidateMSL(row As Int32, col As Int32, str As String)

            Dim items = ListItemMap(col)
            ' Each comma-separated part is checked separately, giving one error per missing item.
            ' A trailing comma, as in "A,", checks an empty part.
            Dim values = str.Split(CChar(","))
            For Each value In values
                If Not items.ContainsKey(value) Then
                    AddError(row, col, "Selection List Item '{0}' not found!", value)
                End If
            Next

        End Sub
        ''' <summary>
        ''' Resolution order: an explicit id only has to exist. Otherwise a name is required.
        ''' Without a type, the cache's count across all worksheets must be exactly 1. With a type,
        ''' that worksheet's loader must exist and hold exactly one match. The id then comes from a
        ''' name lookup, and an existence check runs only when that lookup returns an id. The EntRef
        ''' is always returned, with IsValid marking success.
        ''' </summary>
        Protected Function ValidateEntRef(row As Int32, col As Int32, str As String) As EntRef

            Dim ent = EntRef.Parse(str)
            If (ent.Id.HasValue) Then
                If Not EntityBase.Exists(ent.Id.Value) Then
                    AddError(row, col, "Entity {0} does not exist!", ent.Id.Value)
                Else
                    ent.IsValid = True
                End If
                Return ent
            End If
            If (ent.Name Is Nothing) Then
                AddError(row, col, "Entity Name is required!")
                Return ent
            End If
            Dim entLoader As EntityLoader = Nothing
            If (ent.Type Is Nothing) Then
                Dim count = Task.Cache.GetEntityCountByName(ent.Name)
                If (count = 0) Then
                    AddError(row, col, "Entity Name '{0}' not found in any worksheet!", ent.Name)
                    Return ent
                ElseIf (count > 1) Then
                    AddError(row, col, "Entity Name '{0}' is not unique!", ent.Name)
                    Return ent
                End If
                entLoader = Task.Cache.GetEntityLoader(ent)
            Else
                entLoader = Task.Cache.GetEntityLoaderByType(ent.Type)
                If entLoader Is Nothing Then
                    AddError(row, col, "Worksheet '{0}' not found!", ent.Type)
                    Return ent
                End If
                Dim count = entLoader.GetEntityCountByName(ent.Name)
                If (count = 0) Then
                    AddError(row, col, "Entity Name '{0}' not found in '{1}' worksheet!", ent.Name, ent.Type)
                    Return ent
                ElseIf (count > 1) Then
                    AddError(row, col, "Entity Name '{0}' is not unique!", ent.Name)
                    Return ent
                End If
            End If
            ent.Id = entLoader.GetEntityIdByName(ent.Name)
            If (ent.Id.HasValue) Then
                If Not EntityBase.Exists(ent.Id.Value) Then
                    AddError(row, col, "Entity '{0}' does not exist!", ent.Name)
                    Return ent
                End If
            End If
            ent.IsValid = True
            Return ent

        End Function
        ''' <summary>
        ''' Membership is decided entirely by the task cache's IsUser check on the raw text.
        ''' </summary>
        Private Sub ValidateUserRef(row As Int32, col As Int32, str As String)

            If Not Task.Cache.IsUser(str) Then
                AddError(row, col, "User '{0}' not found!", str)
            End If

        End Sub

#End Region

    End Class

End Namespace
