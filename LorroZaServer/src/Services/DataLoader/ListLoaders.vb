' Loads selection list items and rows of list data from worksheets, each loader validating first
' and then importing in batches. ListItemLoader checks item custom IDs for uniqueness per list,
' using Task.Cache and stored items. It then creates or updates items on lists it expects to find
' through Task.Cache. ListDataLoader, built on ExtLoader, reads a numeric row ID and an entity
' reference per row, hands every column from index 2 onward to ImportExtension, and then calls
' FlushDAO for the row. In both import loops, PutValues runs after each batch's transaction is
' disposed while its session is still open.
Imports Aspose.Cells

Namespace Services.DataLoader

    ''' <summary>
    ''' Each row is one item: the list's custom ID, the item's custom ID, label, value and icon.
    ''' </summary>
    Friend NotInheritable Class ListItemLoader
        Inherits DataLoaderBase

        Friend Sub New(ByVal task As DataLoaderTask, ByVal worksheet As Worksheet)
            MyBase.New(task, worksheet)
        End Sub

#Region " Import "

        Private Enum Column As Integer
            ListCID = 0
            CustomID = 1
            Label = 2
            Value = 3
            Icon = 4
        End Enum

        Private RowCount As Integer

        Protected Overrides Sub _Import()

            Dim sw = Stopwatch.StartNew

            For r = 1 To MaxDataRow Step ROWS_PER_TX
                Dim r2 = Math.Min(MaxDataRow, r + ROWS_PER_TX - 1)

                Using New Sydatra.Core.CoreSession
                    Using New Sydatra.Core.CoreTransaction
                        ImportRows(r, r2, sw)
                    End Using
                    ' Called once per batch, after the transaction closes but inside the session.
                    PutValues()
                End Using
            Next

            If RowCount > 0 Then
                Task.LogInfo("Processed {0} Selection List Items.", RowCount)
            End If

        End Sub

        Private Sub ImportRows(ByVal row1 As Integer, ByVal row2 As Integer, ByVal sw As Stopwatch)
            For row = row1 To row2
                ImportRow(row)

                If sw.ElapsedMilliseconds >= 1000 Then
                    Task.LogInfo("Processed {0} Selection List Items ...", RowCount)
                    sw.Restart()
                End If
            Next
        End Sub

        Private Sub ImportRow(ByVal row As Integer)

            ' Rows missing either custom ID are skipped and not counted.
            Dim cid1 = GetCustomID(row, 0, False)
            If cid1 Is Nothing Then Return

            Dim cid2 = GetCustomID(row, 1, False)
            If cid2 Is Nothing Then Return

            Dim label = GetString(row, 2, True)
            Dim val = GetString(row, 3, True)
            Dim icon = GetString(row, 4, True)

            ' The list is expected in Task.Cache. A new item is added to it and then given its
            ' custom ID; an existing item only has its label, icon and value replaced.
            Dim list = Task.Cache.LoadList(cid1)
            Dim item = Task.Cache.LoadListItem(cid1, cid2)

            If item Is Nothing Then
                item = New LorroZa.Core.Extensions.SelectionListItem(label, val, icon)
                list.Items.Add(item)
                item.SetCustomId(cid2, False)
            Else
                item.Label = label
                item.Icon = icon
                item.Value = val
            End If

            RowCount += 1

        End Sub

#End Region

#Region " Validate "

        Protected Overrides Sub _Validate()
            Using New Sydatra.Core.CoreSession
                Using New Sydatra.Core.CoreTransaction

                    For row = 1 To MaxDataRow
                        ValidateRow(row)
                    Next

                End Using
            End Using

        End Sub

        Private Sub ValidateRow(ByVal row As Integer)

            Dim cid1 = GetCustomID(row, 0, False)
            If cid1 Is Nothing Then Return

            Dim cid2 = GetCustomID(row, 1, False)
            If cid2 Is Nothing Then Return

            Dim label = GetString(row, 2, "Label", 100, True)
            Dim val = GetString(row, 3, "Value", 250, True)
            Dim icon = GetString(row, 4, "Icon", 50, False)

            ' Nothing from the cache is accepted only if the list ID was registered as new;
            ' duplicates can then come only from this sheet.
            Dim list = Task.Cache.LoadList(cid1)
            If list Is Nothing Then

                If Not Task.Cache.IsList(cid1) Then
                    AddError(row, 0, "Selection List not found!")
                    Return
                End If

                If Task.Cache.IsListItem(cid1, cid2) Then
                    AddError(row, 1, "Custom ID is not unique!")
                    Return
                End If

                Task.Cache.AddListItem(cid1, cid2)

            Else
                ' For a known list the stored item is looked up by the list's Id. A stored item is
                ' cached without a duplicate check; a new one must not already be in the cache.
                Dim item = LorroZa.Core.Extensions.SelectionListItem.Load(list.Id, cid2)
                If item IsNot Nothing Then

                    'Finish populating the cache
                    Task.Cache.AddListItem(item)

                Else
                    If Task.Cache.IsListItem(cid1, cid2) Then
                        AddError(row, 1, "Custom ID is not unique!")
                        Return
                    End If

                    Task.Cache.AddListItem(cid1, cid2)

                End If
            End If

        End Sub

#End Region

    End Class

    ''' <summary>
    ''' Each row holds a row ID in column 0, an entity reference in column 1 and one extension value
    ''' in each further column.
    ''' </summary>
    Friend NotInheritable Class ListDataLoader
        Inherits ExtLoader

        Friend Sub New(ByVal task As DataLoaderTask, ByVal worksheet As Worksheet)
            MyBase.New(task, worksheet)
        End Sub

#Region " Import "

        Private Enum Column As Integer
            RowID = 0
            Entity = 1
            Extension1 = 2
        End Enum

        Protected Overrides Sub _Import()

            Dim sw = Stopwatch.StartNew

            For r = 1 To MaxDataRow Step ROWS_PER_TX
                Dim r2 = Math.Min(MaxDataRow, r + ROWS_PER_TX - 1)

                Using New Sydatra.Core.CoreSession
                    Using New Sydatra.Core.CoreTransaction
                        ImportRows(r, r2, sw)
                    End Using
                    PutValues()
                End Using
            Next

            ' Reports MaxDataRow rather than a count of processed rows.
            Task.LogInfo("Processed {0} list rows.", MaxDataRow)

        End Sub

        Private Sub ImportRows(ByVal row1 As Integer, ByVal row2 As Integer, ByVal sw As Stopwatch)
            For row = row1 To row2
                ImportRow(row)

                If sw.ElapsedMilliseconds >= 1000 Then
                    ' Progress reports the current row number rather than a count.
                    Task.LogInfo("Processed {0} list rows ...", row)
                    sw.Restart()
                End If
            Next
        End Sub

        Private Sub ImportRow(ByVal row As Integer)

            ' A missing row ID is read as 0.
            Dim id = GetInt(row, 0, 0).Value
            Dim entUid = ImportEntRef(row, 1, GetString(row, 1, True))

            ' Every column from 2 to MaxDataColumn is passed to ImportExtension with the row's
            ' entity UID and ID.
            For col = 2 To MaxDataColumn
                ImportExtension(row, col, entUid, id)
            Next

            FlushDAO(row, 0)

        End Sub

#End Region

#Region " Validate "

        Protected Overrides Sub _Validate()
            Using New Sydatra.Core.CoreSession
                Using New Sydatra.Core.CoreTransaction

                    ' Headers are validated before the data rows; columns with no header are
                    ' skipped.
                    ValidateHeaders()
                    ValidateData()

                End Using
            End Using

        End Sub

        Private Sub ValidateHeaders()

            For col = 2 To MaxDataColumn
                Dim header = GetHeader(col)
                If header Is Nothing Then Continue For
                ValidateExtensionHeader(col, header, True)
            Next

        End Sub

        Private Sub ValidateData()

            For row = 1 To MaxDataRow

                Dim id = GetInt(row, 0, Nothing)
                Dim entRef = GetString(row, 1, True)
                ' A blank entity reference stops the row's checks, so its extension cells are not
                ' validated.
                If entRef Is Nothing Then
                    AddError(row, 1, "Entity is required!")
                    Continue For
                End If

                ValidateEntRef(row, 1, entRef)

                For col = 2 To MaxDataColumn
                    ValidateExtension(row, col)
                Next

            Next

        End Sub

#End Region

    End Class

End Namespace
