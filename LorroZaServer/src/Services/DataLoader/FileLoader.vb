' Imports file metadata from a worksheet: column 0 holds the file id, 1 the name, 2 the
' description, 3 the document type, and columns 4 onward extension values handled by ExtLoader.
' Validation runs in one session and transaction and checks extension headers before row data, so
' the column maps exist before cells are checked. It also records each row's resolved document
' type id for import. Import then commits in batches of ROWS_PER_TX rows, each in its own session
' and transaction, flushing extension values per row and logging progress about once a second.
Imports Sydatra.Core
Imports Sydatra.Core.Internals

Imports LorroZa.Core
Imports LorroZa.Core.Extensions

Namespace Services.DataLoader

    Friend NotInheritable Class FileLoader : Inherits ExtLoader

        ''' <summary>
        ''' ImportRow and the validation loops use the literal indices 1 to 4, which must stay in
        ''' step with these values.
        ''' </summary>
        Private Enum Column As Int32
            FileID = 0
            Name = 1
            Description = 2
            DocType = 3
            Extension1 = 4
        End Enum
        ''' <summary>
        ''' Maps a sheet row to the document type id found by ValidateDocType. ImportDocType reads
        ''' it, so validation must run on this instance first.
        ''' </summary>
        Private ReadOnly DocTypeMap As New Dictionary(Of Int32, Int32)

        Friend Sub New(ByVal task As DataLoaderTask, worksheet As Aspose.Cells.Worksheet)
            MyBase.New(task, worksheet)
        End Sub

#Region "EntityLoader"

        ''' <summary>
        ''' With MaxDataRow 250 and ROWS_PER_TX 100, the batches are rows 1–100, 101–200 and
        ''' 201–250. PutValues runs after each batch's transaction is disposed but still inside its
        ''' session.
        ''' </summary>
        Protected Overrides Sub _Import()

            Dim sw = Stopwatch.StartNew
            For row1 = 1 To MaxDataRow Step ROWS_PER_TX
                Dim row2 As Integer = Math.Min(MaxDataRow, row1 + ROWS_PER_TX - 1)
                Using New CoreSession
                    Using New CoreTransaction
                        ImportRows(row1, row2, sw)
                    End Using
                    PutValues()
                End Using
            Next

            Task.LogInfo("Processed {0} files.", MaxDataRow)

        End Sub

        Private Sub ImportRows(row1 As Int32, row2 As Int32, sw As Stopwatch)

            For row = row1 To row2
                ImportRow(row)
                ' One stopwatch spans all batches and is restarted after each message, so progress
                ' lines come about a second apart.
                If (sw.ElapsedMilliseconds >= 1000L) Then
                    Task.LogInfo("Processed {0} files ...", row)
                    sw.Restart()
                End If
            Next

        End Sub
        Private Sub ImportRow(ByVal row As Int32)

            ' .Value throws InvalidOperationException when the id cell is empty; ValidateData
            ' reports that case as an error.
            Dim entId = GetInt(row, CInt(Column.FileID), Nothing).Value
            Dim file = LorroZa.Core.File.Load(entId)

            file.Name = GetString(row, 1, True)
            file.Description = GetString(row, 2, True)
            ImportDocType(row, 3, file)

            For col = 4 To MaxDataColumn
                ImportExtension(row, col, entId)
            Next

            ' Flushing per row writes each file's extension values before the next row starts
            ' filling the buffer.
            FlushDAOs()

        End Sub

        ''' <summary>
        ''' The default keyword loads the default document type. Any other text uses the id recorded
        ''' for this row during validation, and a row with nothing recorded throws
        ''' KeyNotFoundException.
        ''' </summary>
        Private Sub ImportDocType(row As Int32, col As Int32, file As LorroZa.Core.File)

            Dim action = GetAction(row, col, {ACTION_IGNORE})
            If (action IsNot Nothing) Then
                Select Case action.ToLower
                    Case ACTION_DEFAULT
                        file.DocType = DocumentType.LoadDefault
                    Case Else
                        file.DocType = DocumentType.Load(DocTypeMap(row))
                End Select
            End If

        End Sub

#End Region

#Region "Validator"

        Protected Overrides Sub _Validate()

            Using New CoreSession
                Using New CoreTransaction
                    ValidateHeaders()
                    ValidateData()
                End Using
            End Using

        End Sub

        Private Sub ValidateHeaders()

            ' List mode is off, so any list extension header on this sheet is rejected.
            For col = 4 To MaxDataColumn
                Dim header = GetHeader(col)
                If (header IsNot Nothing) Then
                    ValidateExtensionHeader(col, header, False)
                End If
            Next

        End Sub
        Private Sub ValidateData()

            For row = 1 To MaxDataRow
                Dim entId = GetInt(row, CInt(Column.FileID), Nothing)
                ' The return values are discarded; these calls run only for the checks GetString
                ' makes with the given label and limit.
                GetString(row, CInt(Column.Name), "File Name", 234, False)
                GetString(row, CInt(Column.Description), "File Description", 1000, False)
                If Not entId.HasValue Then
                    AddError(row, CInt(Column.FileID), "File ID is required!")
                Else
                    Dim file = LorroZa.Core.File.Load(entId.Value)
                    If file Is Nothing Then
                        AddError(row, CInt(Column.FileID), "File {0} not found!", entId.Value)
                    End If
                End If
                ValidateDocType(row, 3)
                For col = 4 To MaxDataColumn
                    ValidateExtension(row, col)
                Next
            Next

        End Sub

        Private Sub ValidateDocType(row As Int32, col As Int32)

            Dim action = GetAction(row, col, {ACTION_DEFAULT, ACTION_IGNORE})
            If (action IsNot Nothing) Then
                ' The cell text is used as the document type's custom id; only a successful match
                ' is recorded for import.
                Dim doctype = ElementWithCustomId(Of DocumentType, Int32).Load(action)
                If (doctype Is Nothing) Then
                    AddError(row, col, "Document Type '{0}' not found!", action)
                Else
                    DocTypeMap(row) = doctype.Id
                End If
            End If

        End Sub

#End Region

    End Class

End Namespace
