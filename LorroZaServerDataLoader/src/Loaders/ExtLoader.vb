' Validates and imports worksheet cells that hold values for extension columns on entities, for
' loaders that derive from this class. The validation pass must run first. ValidateExtensionHeader
' turns each header into an extension column id in ExtensionMap and, for list columns, an
' item-text-to-id map in ListItemMap. ValidateExtension then checks each cell against the column's
' type and bounds. The import pass reads the same maps through ImportExtension and gathers values
' into cached ExtensionDAO objects. FlushDAOs or FlushDAO then writes them and empties the cache.
Imports Sydatra.Data
Imports LorroZa.Core
Imports LorroZa.Core.Extensions

Namespace Loaders

    Friend MustInherit Class ExtLoader
        Inherits DataLoader

        ''' <summary>
        ''' Pending DAOs keyed "extensionId/entityId/rowId", so several cells that target the same
        ''' extension record share one DAO until a flush.
        ''' </summary>
        Private ReadOnly ExtDAOs As New Dictionary(Of String, ExtensionDAO)
        ''' <summary>
        ''' Worksheet column index to extension column id; filled only for headers that passed
        ''' ValidateExtensionHeader.
        ''' </summary>
        Private ReadOnly ExtensionMap As New Dictionary(Of Integer, Integer)
        ''' <summary>
        ''' Worksheet column index to a map from selection list item text to item id; filled only
        ''' for list-typed columns.
        ''' </summary>
        Private ReadOnly ListItemMap As New Dictionary(Of Integer, Dictionary(Of String, Integer))
        ''' <summary>
        ''' Id of the one list data extension that list headers may use; set by the first list
        ''' header that validates.
        ''' </summary>
        Private ListExtensionId As Integer?

        Protected Sub New(ByVal task As DataLoaderTask, ByVal worksheet As Aspose.Cells.Worksheet)
            MyBase.New(task, worksheet)
        End Sub

#Region "Extension Cells"

        ''' <summary>
        ''' Converts the cell text to the column's type and stores it on the DAO for (extension,
        ''' entId, rowId). ExtensionMap must already hold col, or the lookup throws. Typed
        ''' conversions use VB's CBool/CDate/CDec/CInt/CLng, which throw on text that
        ''' ValidateExtension would have flagged.
        ''' </summary>
        Protected Sub ImportExtension(ByVal row As Integer, ByVal col As Integer, ByVal entId As Integer, Optional rowId As Integer = 0)
            Dim Value = GetString(row, col, True)

            If Value IsNot Nothing Then
                Dim Column = ExtensionColumn.Load(ExtensionMap(col))

                ' Action keywords are matched case-insensitively; clear stores Nothing for the
                ' column, ignore leaves it untouched.
                Select Case Value.ToLower
                    Case ACTION_CLEAR
                        GetDAO(Column.Extension, entId, rowId).SetObject(Column.Id, Nothing)
                        Exit Sub

                    Case ACTION_IGNORE
                        Exit Sub
                End Select

                Dim XValue As Object = Nothing

                Select Case Column.ColumnClass
                    Case "BooleanColumn"
                        XValue = CBool(Value)
                    Case "DateTimeColumn"
                        XValue = CDate(Value)
                    Case "DecimalColumn"
                        XValue = CDec(Value)
                    Case "Int32Column"
                        XValue = CInt(Value)
                    Case "Int64Column"
                        XValue = CLng(Value)
                    Case "StringColumn"
                        XValue = Value
                    Case "SingleSelectListColumn"
                        ' Exact item-text lookup; text that is not in the list throws here.
                        XValue = ListItemMap(col)(Value)
                    Case "MultiSelectListColumn"
                        XValue = ImportMSL(row, col, Value)
                    Case "EntityColumn"
                        XValue = ImportEntRef(row, col, Value)
                    Case "UserColumn"
                        ' A column class not listed here leaves XValue as Nothing, and Nothing is
                        ' then stored.
                        XValue = Task.Cache.GetUserID(Value)
                End Select

                GetDAO(Column.Extension, entId, rowId).SetObject(Column.Id, XValue)
            End If
        End Sub

        ''' <summary>
        ''' Splits on commas with no trimming and maps each piece to its item id in the order given.
        ''' </summary>
        Private Function ImportMSL(ByVal row As Integer, ByVal col As Integer, ByVal str As String) As List(Of Integer)
            Dim IDs As New List(Of Integer)

            For Each Item In str.Split(","c)
                IDs.Add(ListItemMap(col)(Item))
            Next

            Return IDs
        End Function

        ''' <summary>
        ''' Resolves the reference to an entity and rewrites the cell as "Name {Id}"; e.g. an entity
        ''' named Pump with Id 42 becomes "Pump {42}".
        ''' </summary>
        Protected Function ImportEntRef(ByVal row As Integer, ByVal col As Integer, ByVal str As String) As Integer
            Dim ERef = EntRef.Parse(str)
            Dim Ent = Task.Cache.GetEntityByRef(ERef)

            PutValue(row, col, String.Format("{0} {{{1}}}", Ent.Name, Ent.Id))
            Return Ent.Id
        End Function

        ''' <summary>
        ''' Flushes only the first pending DAO and writes its RowID into the given cell. The cache
        ''' is emptied before the flush, so any other pending DAOs are dropped without being
        ''' flushed.
        ''' </summary>
        Protected Sub FlushDAO(ByVal row As Integer, ByVal col As Integer)
            Dim DAO = ExtDAOs.Values.FirstOrDefault

            If DAO IsNot Nothing Then
                ExtDAOs.Clear()
                DAO.Flush()
                PutValue(row, col, DAO.RowID)
            End If
        End Sub

        ''' <summary>
        ''' Writes every pending DAO, then empties the cache so the next entity starts with new
        ''' DAOs.
        ''' </summary>
        Protected Sub FlushDAOs()
            For Each DAO In ExtDAOs.Values
                DAO.Flush()
            Next

            ExtDAOs.Clear()
        End Sub

        ''' <summary>
        ''' Returns the cached DAO for the key or creates and caches one; e.g. extension 5, entity
        ''' 42, row 0 gives key "5/42/0".
        ''' </summary>
        Private Function GetDAO(ByVal ext As Extension, ByVal entId As Integer, ByVal rowId As Integer) As ExtensionDAO
            Dim DAO As ExtensionDAO = Nothing
            Dim Key = String.Format("{0}/{1}/{2}", ext.Id, entId, rowId)

            If Not ExtDAOs.TryGetValue(Key, DAO) Then
                DAO = New ExtensionDAO(ext, entId, rowId)
                ExtDAOs(Key) = DAO
            End If

            Return DAO
        End Function

#End Region

#Region "Extension Validations"

        ''' <summary>
        ''' Parses a header of the form "ExtensionId:ColumnId" and records the column mapping on
        ''' success. Errors are reported on row 0. "A:B" splits into two parts and is accepted; "A"
        ''' or "A:B:C" is rejected. When list is True the column must belong to a list data
        ''' extension, and all such headers must share one extension. When list is False, list data
        ''' extensions are refused.
        ''' </summary>
        Protected Function ValidateExtensionHeader(ByVal col As Integer, ByVal idstr As String, Optional list As Boolean = False) As Boolean
            If String.IsNullOrWhiteSpace(idstr) Then
                AddError(0, col, "Extension/Column Custom IDs required!")
                Return False
            End If

            Dim IDs = idstr.Split(":"c)

            If IDs.Length <> 2 Then
                AddError(0, col, "Invalid Extension/Column format!")
                Return False
            End If

            Dim Xcol = ExtensionColumn.Load(IDs(0), IDs(1))

            If Xcol Is Nothing Then
                AddError(0, col, "Extension Column {0} not found!", idstr)
                Return False
            End If

            If list Then
                If Not Xcol.Extension.IsList Then
                    AddError(0, col, "List Data Extension is required!")
                    Return False
                End If

                If ListExtensionId IsNot Nothing Then
                    If ListExtensionId <> Xcol.Extension.Id Then
                        AddError(0, col, "Multiple List Data Extensions are not allowed!")
                        Return False
                    End If
                Else
                    ListExtensionId = Xcol.Extension.Id
                End If
            ElseIf Xcol.Extension.IsList Then
                AddError(0, col, "List Data Extensions are not allowed!")
                Return False
            End If

            Dim XSSL = TryCast(Xcol, ListColumn)

            If XSSL IsNot Nothing Then
                If XSSL.SelectionList Is Nothing Then
                    AddError(0, col, "List Column {0} has no Selection List!", IDs(1))
                    Return False
                End If

                ' List columns get their item map cached here so cell checks and imports need no
                ' further lookups.
                ListItemMap(col) = Task.Cache.GetListItemMap(XSSL.SelectionList)
            End If

            ' Recorded last, so a header that failed any check has no ExtensionMap entry and its
            ' cells are skipped by ValidateExtension.
            ExtensionMap(col) = Xcol.Id

            Return True
        End Function

        ''' <summary>
        ''' Dispatches one cell to the check for its column type. No check runs when GetAction
        ''' yields Nothing. Text still wrapped in square brackets is an action name that is not
        ''' allowed here.
        ''' </summary>
        Protected Sub ValidateExtension(ByVal row As Integer, ByVal col As Integer)
            Dim Value = GetAction(row, col, ACTION_CLEAR, ACTION_IGNORE)

            If Value Is Nothing Then
                Exit Sub
            End If

            If Value.StartsWith("[") AndAlso Value.EndsWith("]") Then
                AddError(row, col, "Unrecognized action!")
                Exit Sub
            End If

            Dim ColId = 0
            ' Columns whose header did not validate have no mapping and are skipped silently; the
            ' header error already covers them.
            If Not ExtensionMap.TryGetValue(col, ColId) Then
                Exit Sub
            End If

            Dim Xcol = ExtensionColumn.Load(ColId)

            Select Case Xcol.ColumnClass
                Case "BooleanColumn"
                    ValidateBoolean(row, col, Value, CType(Xcol, BooleanColumn))

                Case "DateTimeColumn"
                    ValidateDate(row, col, Value, CType(Xcol, DateTimeColumn))

                Case "DecimalColumn"
                    ValidateDecimal(row, col, Value, CType(Xcol, DecimalColumn))

                Case "Int32Column"
                    ValidateInt32(row, col, Value, CType(Xcol, Int32Column))

                Case "Int64Column"
                    ValidateInt64(row, col, Value, CType(Xcol, Int64Column))

                Case "StringColumn"
                    ValidateString(row, col, Value, CType(Xcol, StringColumn))

                Case "SingleSelectListColumn"
                    ValidateSSL(row, col, Value)

                Case "MultiSelectListColumn"
                    ValidateMSL(row, col, Value)

                Case "EntityColumn"
                    ValidateEntRef(row, col, Value)

                Case "UserColumn"
                    ValidateUserRef(row, col, Value)

                Case Else
                    AddError(row, col, "Unrecognized Column Type: {0}", Xcol.ColumnClass)
            End Select
        End Sub

        Private Sub ValidateBoolean(ByVal row As Integer, ByVal col As Integer, ByVal str As String, ByVal xcol As BooleanColumn)
            Dim XValue As Boolean = False

            ' Boolean.TryParse accepts only "True"/"False", in any case, with surrounding
            ' whitespace.
            If Not Boolean.TryParse(str, XValue) Then
                AddError(row, col, "Not a valid boolean!")
            End If
        End Sub

        Private Sub ValidateDate(ByVal row As Integer, ByVal col As Integer, ByVal str As String, ByVal xcol As DateTimeColumn)
            Dim XValue As DateTime

            If Not DateTime.TryParse(str, XValue) Then
                AddError(row, col, "Not a valid date/time!")
                Exit Sub
            End If

            ' A column-specific Min/Max takes precedence; when it is Nothing, the type's absolute
            ' bound is used.
            Dim XMin = If(xcol.Min, xcol.AbsoluteMin).ToDateTime(Nothing)
            Dim XMax = If(xcol.Max, xcol.AbsoluteMax).ToDateTime(Nothing)

            If XValue < XMin Then
                AddError(row, col, "Must not be before {0}!", XMin)
            ElseIf XValue > XMax Then
                AddError(row, col, "Must not be after {0}!", XMax)
            End If
        End Sub

        Private Sub ValidateDecimal(ByVal row As Integer, ByVal col As Integer, ByVal str As String, ByVal xcol As DecimalColumn)
            Dim XValue As Decimal

            If Not Decimal.TryParse(str, XValue) Then
                AddError(row, col, "Not a valid decimal!")
                Exit Sub
            End If

            ' Checks precision and scale: with DataSize 5 and DataScale 2, 1234.5 needs 6 digits
            ' as 1234.50 and raises SqlTruncateException. A value that fits is replaced by its
            ' form adjusted to DataScale places before the range check.
            Try
                Dim sqlDec = New System.Data.SqlTypes.SqlDecimal(XValue)
                sqlDec = System.Data.SqlTypes.SqlDecimal.ConvertToPrecScale(sqlDec, xcol.DataSize, xcol.DataScale)
                XValue = sqlDec.Value
            Catch ex As System.Data.SqlTypes.SqlTruncateException
                AddError(row, col, "Must be {0} digits or less, and {1} decimal places or less.", xcol.DataSize, xcol.DataScale)
            End Try

            Dim XMin = If(xcol.Min, xcol.AbsoluteMin).ToDecimal(Nothing)
            Dim XMax = If(xcol.Max, xcol.AbsoluteMax).ToDecimal(Nothing)

            If XValue < XMin Then
                AddError(row, col, "Must not be less than {0}!", XMin)
            ElseIf XValue > XMax Then
                AddError(row, col, "Must not be greater than {0}!", XMax)
            End If
        End Sub

        Private Sub ValidateInt32(ByVal row As Integer, ByVal col As Integer, ByVal str As String, ByVal xcol As Int32Column)
            Dim XValue As Integer

            If Not Integer.TryParse(str, XValue) Then
                AddError(row, col, "Not a valid integer!")
                Exit Sub
            End If

            Dim XMin = If(xcol.Min, xcol.AbsoluteMin).ToInt32(Nothing)
            Dim XMax = If(xcol.Max, xcol.AbsoluteMax).ToInt32(Nothing)

            If XValue < XMin Then
                AddError(row, col, "Must not be less than {0}!", XMin)
            ElseIf XValue > XMax Then
                AddError(row, col, "Must not be greater than {0}!", XMax)
            End If
        End Sub

        Private Sub ValidateInt64(ByVal row As Integer, ByVal col As Integer, ByVal str As String, ByVal xcol As Int64Column)
            Dim XValue As Long

            If Not Long.TryParse(str, XValue) Then
                AddError(row, col, "Not a valid integer!")
                Exit Sub
            End If

            Dim XMin = If(xcol.Min, xcol.AbsoluteMin).ToInt64(Nothing)
            Dim XMax = If(xcol.Max, xcol.AbsoluteMax).ToInt64(Nothing)

            If XValue < XMin Then
                AddError(row, col, "Must not be less than {0}!", XMin)
            ElseIf XValue > XMax Then
                AddError(row, col, "Must not be greater than {0}!", XMax)
            End If
        End Sub

        Private Sub ValidateString(ByVal row As Integer, ByVal col As Integer, ByVal str As String, ByVal xcol As StringColumn)
            ' Min/Max here are character counts on the raw cell text.
            Dim XMin = If(xcol.Min, xcol.AbsoluteMin).ToInt32(Nothing)
            Dim XMax = If(xcol.Max, xcol.AbsoluteMax).ToInt32(Nothing)

            If str.Length < XMin Then
                AddError(row, col, "Must contain at least {0} characters!", XMin)
            ElseIf str.Length > XMax Then
                AddError(row, col, "Must contain {0} characters or less!", XMax)
            End If
        End Sub

        Private Sub ValidateSSL(ByVal row As Integer, ByVal col As Integer, ByVal str As String)
            Dim ListItems = ListItemMap(col)

            If Not ListItems.ContainsKey(str) Then
                AddError(row, col, "Selection List Item '{0}' not found!", str)
            End If
        End Sub

        ''' <summary>
        ''' Each comma-separated piece is checked as it stands, so a space after a comma becomes
        ''' part of the item text and must match exactly.
        ''' </summary>
        Private Sub ValidateMSL(ByVal row As Integer, ByVal col As Integer, ByVal str As String)
            Dim ListItems = ListItemMap(col)

            For Each Item In str.Split(","c)
                If Not ListItems.ContainsKey(Item) Then
                    AddError(row, col, "Selection List Item '{0}' not found!", Item)
                End If
            Next
        End Sub

        ''' <summary>
        ''' Resolves an entity reference and returns it with IsValid set only when resolution
        ''' succeeds, so callers can read Id and IsValid. A reference with an Id only needs that
        ''' entity to exist. A reference by name must match exactly one entity: in any worksheet
        ''' when no type is given, or in the worksheet named by the type.
        ''' </summary>
        Protected Function ValidateEntRef(ByVal row As Integer, ByVal col As Integer, ByVal str As String) As EntRef
            Dim ERef = EntRef.Parse(str)

            If ERef.Id IsNot Nothing Then
                ' Check for the entity existence.
                If Not EntityBase.Exists(ERef.Id.Value) Then
                    AddError(row, col, "Entity {0} does not exist!", ERef.Id)
                    Return ERef
                End If

                ERef.IsValid = True
                Return ERef
            End If

            ' Check for the entity name.
            If ERef.Name Is Nothing Then
                AddError(row, col, "Entity Name is required!")
                Return ERef
            End If

            ' Check for the entity name existence.
            Dim EntLoader As EntityLoader = Nothing

            If ERef.Type Is Nothing Then
                Select Case Task.Cache.GetEntityCountByName(ERef.Name)
                    Case 0
                        AddError(row, col, "Entity Name '{0}' not found in any worksheet!", ERef.Name)
                        Return ERef
                    Case Is > 1
                        AddError(row, col, "Entity Name '{0}' is not unique!", ERef.Name)
                        Return ERef
                End Select

                EntLoader = Task.Cache.GetEntityLoader(ERef)
            Else
                EntLoader = Task.Cache.GetEntityLoaderByType(ERef.Type)

                If EntLoader Is Nothing Then
                    AddError(row, col, "Worksheet '{0}' not found!", ERef.Type)
                    Return ERef
                End If

                Select Case EntLoader.GetEntityCountByName(ERef.Name)
                    Case 0
                        AddError(row, col, "Entity Name '{0}' not found in '{1}' worksheet!", ERef.Name, ERef.Type)
                        Return ERef
                    Case Is > 1
                        AddError(row, col, "Entity Name '{0}' is not unique!", ERef.Name)
                        Return ERef
                End Select
            End If

            ' A name can map to no Id; such a reference is still marked valid, and the existence
            ' check runs only when an Id comes back.
            ERef.Id = EntLoader.GetEntityIdByName(ERef.Name)

            If ERef.Id IsNot Nothing Then
                ' Check for the entity existence.
                If Not EntityBase.Exists(ERef.Id.Value) Then
                    AddError(row, col, "Entity '{0}' does not exist!", ERef.Name)
                    Return ERef
                End If
            End If

            ERef.IsValid = True
            Return ERef
        End Function

        ''' <summary>
        ''' User cells are validated only by name lookup in the task cache; ImportExtension resolves
        ''' the id later.
        ''' </summary>
        Private Sub ValidateUserRef(ByVal row As Integer, ByVal col As Integer, ByVal str As String)
            If Not Task.Cache.IsUser(str) Then
                AddError(row, col, "User '{0}' not found!", str)
            End If
        End Sub

#End Region

    End Class

End Namespace
