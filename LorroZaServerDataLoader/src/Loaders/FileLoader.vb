' Updates existing files from a worksheet. Column 0 holds the file id; the other columns set the
' name, description, document type or extension values. OnValidate must run before OnImport.
' Validation classifies every header column in ColumnTypes and resolves document types per row
' into DocTypeMap. Import reads both maps and processes rows in batches, each inside its own
' DataSession.
Imports Sydatra.Data
Imports LorroZa.Core
Imports LorroZa.Core.Files

Namespace Loaders

    Friend NotInheritable Class FileLoader
        Inherits ExtLoader

        Private Enum Column
            FileID
            Optional1
        End Enum

        Private Enum ColumnType
            Ignore
            Name
            Description
            DocType
            Extension
        End Enum

        ''' <summary>
        ''' Worksheet row to resolved document type id, filled by ValidateDocType and read by
        ''' ImportDocType.
        ''' </summary>
        Private ReadOnly DocTypeMap As New Dictionary(Of Integer, Integer)
        ''' <summary>
        ''' Column index to its role; ValidateHeaders gives every column from 1 to MaxDataColumn an
        ''' entry, Ignore by default.
        ''' </summary>
        Private ReadOnly ColumnTypes As New Dictionary(Of Integer, ColumnType)

        Friend Sub New(ByVal task As DataLoaderTask, ByVal worksheet As Aspose.Cells.Worksheet)
            MyBase.New(task, worksheet)
        End Sub

#Region "Import Funtions"

        ''' <summary>
        ''' Rows are split into batches of ROWS_PER_TX. If it were 100 with 250 data rows, the
        ''' batches would be 1-100, 101-200 and 201-250, the last cut by Math.Min. PutValues runs
        ''' once per batch, after that batch's session is disposed.
        ''' </summary>
        Protected Overrides Sub OnImport()
            Dim sw = Stopwatch.StartNew

            For r1 = 1 To MaxDataRow Step ROWS_PER_TX
                Dim r2 As Integer = Math.Min(MaxDataRow, r1 + ROWS_PER_TX - 1)

                Using Session As New DataSession
                    ImportRows(r1, r2, sw)
                End Using

                PutValues()
            Next

            Task.LogInfo("Processed {0} files.", MaxDataRow)
        End Sub

        Private Sub ImportRows(ByVal row1 As Integer, ByVal row2 As Integer, ByVal sw As Stopwatch)
            For r = row1 To row2
                ImportRow(r)

                ' Progress is logged at most about once a second; restarting the stopwatch starts
                ' the next interval.
                If sw.ElapsedMilliseconds >= 1000 Then
                    Task.LogInfo("Processed {0} files ...", r)
                    sw.Restart()
                End If
            Next
        End Sub

        ''' <summary>
        ''' Rows without a file id are skipped. Extension values use the file id as entity id and
        ''' row id 0. They are flushed at the end of each row, so each file's values are written
        ''' before the next row.
        ''' </summary>
        Private Sub ImportRow(ByVal row As Integer)
            Dim FileID = GetInt(row, 0, Nothing)

            If FileID IsNot Nothing Then
                Dim File As LorroZa.Core.Files.File = LorroZa.Core.Files.File.Load(FileID.Value)

                For c = 1 To MaxDataColumn
                    Dim ColType = ColumnType.Ignore

                    If Not ColumnTypes.TryGetValue(c, ColType) Then
                        Continue For
                    End If

                    Select Case ColType
                        Case ColumnType.Name
                            File.Name = GetString(row, c, True)
                        Case ColumnType.Description
                            File.Description = GetString(row, c, True)
                        Case ColumnType.DocType
                            ImportDocType(row, c, File)
                        Case ColumnType.Extension
                            ImportExtension(row, c, FileID.Value, 0)
                    End Select
                Next

                FlushDAOs()
            End If
        End Sub

        ''' <summary>
        ''' Uses the document type id that ValidateDocType stored for this row; the default action
        ''' instead loads the default document type.
        ''' </summary>
        Private Sub ImportDocType(ByVal row As Integer, ByVal col As Integer, ByVal file As LorroZa.Core.Files.File)
            Dim Value = GetAction(row, col, ACTION_IGNORE)

            If Value IsNot Nothing Then
                Select Case Value.ToLower
                    Case ACTION_DEFAULT
                        file.DocType = DocumentType.LoadDefault
                    Case Else
                        file.DocType = DocumentType.Load(DocTypeMap(row))
                End Select
            End If
        End Sub

#End Region

#Region "Validate Functions"

        Protected Overrides Sub OnValidate()
            Using Session As New DataSession
                ValidateHeaders()
                ValidateData()
            End Using
        End Sub

        ''' <summary>
        ''' Header names are matched case-insensitively with several aliases. Any other non-empty
        ''' header is treated as a non-list extension header and becomes an Extension column only if
        ''' it validates.
        ''' </summary>
        Private Sub ValidateHeaders()
            For col = 1 To MaxDataColumn
                ColumnTypes(col) = ColumnType.Ignore

                Dim hdr = GetHeader(col)

                If hdr Is Nothing Then
                    Continue For
                End If

                Select Case hdr.ToLower()
                    Case "name"
                        ValidateHeader(col, ColumnType.Name, "Name")
                    Case "description", "desc"
                        ValidateHeader(col, ColumnType.Description, "Description")
                    Case "document type", "doc type", "doctype"
                        ValidateHeader(col, ColumnType.DocType, "Document Type")
                    Case Else
                        If ValidateExtensionHeader(col, hdr, False) Then
                            ColumnTypes(col) = ColumnType.Extension
                        End If
                End Select
            Next
        End Sub

        Private Sub ValidateHeader(ByVal col As Integer, ByVal colType As ColumnType, ByVal header As String)
            ' The current column is already Ignore at this point, so only earlier columns can make
            ' this a duplicate.
            If ColumnTypes.Values.Contains(colType) Then
                AddError(0, col, "Only one '{0}' column is allowed!", header)
            Else
                ColumnTypes(col) = colType
            End If
        End Sub

        ''' <summary>
        ''' A missing file is reported, but its cells are still checked so all errors on the row
        ''' appear together.
        ''' </summary>
        Private Sub ValidateData()
            For row = 1 To MaxDataRow
                Dim FileID = GetInt(row, 0, Nothing)

                If FileID IsNot Nothing Then
                    Dim File As LorroZa.Core.Files.File = LorroZa.Core.Files.File.Load(FileID.Value)

                    If File Is Nothing Then
                        AddError(row, 0, "File {0} not found!", FileID.Value)
                    End If

                    For col = 1 To MaxDataColumn
                        Dim ColType = ColumnType.Ignore

                        If Not ColumnTypes.TryGetValue(col, ColType) Then
                            Continue For
                        End If

                        Select Case ColType
                            Case ColumnType.Name
                                ' Names are limited to 234 characters and descriptions to 1000.
                                GetString(row, col, "File Name", 234, False)
                            Case ColumnType.Description
                                GetString(row, col, "File Description", 1000, False)
                            Case ColumnType.DocType
                                ValidateDocType(row, col)
                            Case ColumnType.Extension
                                ValidateExtension(row, col)
                        End Select
                    Next
                End If
            Next
        End Sub

        ''' <summary>
        ''' Resolves the document type by the cell text and remembers its id per row so import does
        ''' not look it up again.
        ''' </summary>
        Private Sub ValidateDocType(ByVal row As Integer, ByVal col As Integer)
            Dim Value = GetAction(row, col, ACTION_DEFAULT, ACTION_IGNORE)

            If Value IsNot Nothing Then
                Dim DocType = DocumentType.Load(Value)

                If DocType Is Nothing Then
                    AddError(row, col, "Document Type '{0}' not found!", Value)
                Else
                    DocTypeMap(row) = DocType.Id
                End If
            End If
        End Sub

#End Region

    End Class

End Namespace
