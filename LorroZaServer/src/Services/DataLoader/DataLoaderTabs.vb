' Reads the "(tabs)" worksheet, a table that names the workbook's other worksheets and gives each
' one a load type. It then registers one loader per listed sheet with the owning DataLoaderTask.
' Init runs _Validate through the base Validate first, which fills the Tabs dictionary, and only
' then calls RegisterLoaders, which reads that dictionary. The order in RegisterLoaders fixes the
' order in which the task later validates and imports each sheet. Adding any Lists, ListItems,
' Extension or Column tab switches the task into model-update mode, and in that mode entity, file
' and list-data tabs are left out.
Imports Aspose
Imports Aspose.Cells
Imports LorroZa.Core
Imports LorroZa.Core.Security

Namespace Services.DataLoader
    Friend NotInheritable Class DataLoaderTabs
        Inherits DataLoaderBase

        ''' <summary>
        ''' One accepted row of the configuration sheet. CustomID is filled only for entity tabs.
        ''' </summary>
        Private NotInheritable Class TabInfo
            Friend ReadOnly Worksheet As Cells.Worksheet
            Friend CustomID As String

            Friend Sub New(ws As Cells.Worksheet)
                Me.Worksheet = ws
            End Sub
        End Class

        ''' <summary>
        ''' Column positions read from the configuration sheet: a skip marker, the worksheet name,
        ''' the type text and an optional entity type id.
        ''' </summary>
        Private Enum Column
            Skip
            Name
            Type
            CustomID
        End Enum

        ''' <summary>
        ''' Singular and plural spellings share one value, so "Group" and "Groups" parse the same.
        ''' "List" maps to ListData, not to Lists, so a "List" row loads list data rather than list
        ''' definitions.
        ''' </summary>
        Private Enum TabType
            Group
            Groups = Group
            User
            Users = User
            Lists
            ListItems
            Extension
            Extensions = Extension
            Column
            Columns = Column
            Entity
            Entities = Entity
            File
            Files = File
            ListData
            List = ListData
            Tag
            Tags = Tag
            Expression
            Expressions = Expression
        End Enum

        Private Sub New(task As DataLoaderTask, ws As Cells.Worksheet)
            MyBase.New(task, ws)
        End Sub

        ''' <summary>
        ''' Returns the error count. A missing or non-worksheet "(tabs)" sheet counts as one error
        ''' and registers no loaders. Otherwise loaders are registered for every accepted row, even
        ''' when other rows failed validation.
        ''' </summary>
        Friend Shared Function Init(task As DataLoaderTask) As Integer
            Dim sheet As Cells.Worksheet = task.Workbook.Worksheets("(tabs)")
            If sheet Is Nothing OrElse sheet.Type <> SheetType.Worksheet Then
                task.LogError("Configuration worksheet not found!")
                Return 1
            End If
            Dim dlt As New DataLoaderTabs(task, sheet)
            Dim result As Integer = dlt.Validate()
            dlt.RegisterLoaders()
            Return result
        End Function

        ''' <summary>
        ''' The task stores loaders in registration order, so tags and expressions come before
        ''' groups and users, and model tabs come before data tabs.
        ''' </summary>
        Private Sub RegisterLoaders()
            Dim tabList As List(Of TabInfo) = Nothing
            If Me.Tabs.TryGetValue(TabType.Tag, tabList) Then
                For Each ti In tabList
                    Me.Task.RegisterLoader(New TagLoader(Me.Task, ti.Worksheet))
                Next
            End If
            If Me.Tabs.TryGetValue(TabType.Expression, tabList) Then
                For Each ti In tabList
                    Me.Task.RegisterLoader(New ExpressionLoader(Me.Task, ti.Worksheet))
                Next
            End If
            If Me.Tabs.TryGetValue(TabType.Group, tabList) Then
                For Each ti In tabList
                    Me.task.RegisterLoader(New GroupLoader(Me.task, ti.Worksheet))
                Next
            End If
            If Me.Tabs.TryGetValue(TabType.User, tabList) Then
                For Each ti In tabList
                    Me.task.RegisterLoader(New UserLoader(Me.task, ti.Worksheet))
                Next
            End If
            If Me.Tabs.TryGetValue(TabType.Lists, tabList) Then
                Me.task.UpdateModel = True
                For Each ti In tabList
                    Me.task.RegisterLoader(New ListLoader(Me.task, ti.Worksheet))
                Next
            End If
            If Me.Tabs.TryGetValue(TabType.ListItems, tabList) Then
                Me.task.UpdateModel = True
                For Each ti In tabList
                    Me.task.RegisterLoader(New ListItemLoader(Me.task, ti.Worksheet))
                Next
            End If
            If Me.Tabs.TryGetValue(TabType.Extension, tabList) Then
                Me.task.UpdateModel = True
                For Each ti In tabList
                    Me.task.RegisterLoader(New ExtensionLoader(Me.task, ti.Worksheet))
                Next
            End If
            If Me.Tabs.TryGetValue(TabType.Column, tabList) Then
                Me.task.UpdateModel = True
                For Each ti In tabList
                    Me.task.RegisterLoader(New ColumnLoader(Me.task, ti.Worksheet))
                Next
            End If
            ' Only this method sets UpdateModel among the code shown. Once any model tab was
            ' registered above, Entity, File and ListData tabs are ignored for this run.
            If Not Me.task.UpdateModel Then
                If Me.Tabs.TryGetValue(TabType.Entity, tabList) Then
                    For Each ti In tabList
                        Me.Task.RegisterLoader(New EntityLoader(Me.Task, ti.Worksheet, ti.CustomID))
                    Next
                End If
                If Me.Tabs.TryGetValue(TabType.File, tabList) Then
                    For Each ti In tabList
                        Me.Task.RegisterLoader(New FileLoader(Me.Task, ti.Worksheet))
                    Next
                End If
                If Me.Tabs.TryGetValue(TabType.ListData, tabList) Then
                    For Each ti In tabList
                        Me.task.RegisterLoader(New ListDataLoader(Me.task, ti.Worksheet))
                    Next
                End If
            End If
        End Sub

        ''' <summary>
        ''' This loader only configures other loaders, so it has nothing to import.
        ''' </summary>
        Protected Overrides Sub _Import()
        End Sub

        Protected Overrides Sub _Validate()
            Dim etypes As HashSet(Of String) = Nothing
            ' Sheet names already accepted, compared case-insensitively, so a second row naming
            ' the same sheet is rejected. A rejected row is never added here, so a later valid row
            ' for that sheet can still succeed.
            Dim tabNames_ As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            For row As Integer = 1 To Me.MaxDataRow
                ' Any value in the skip column drops the row without an error.
                If Me.GetString(row, Column.Skip, True) IsNot Nothing Then
                    Continue For
                End If
                Dim name_ As String = Me.GetString(row, Column.Name, False)
                If name_ Is Nothing Then
                    Continue For
                End If
                Dim tabKind As TabType
                ' GetTabType reports its own error for unknown text. A blank type cell skips the
                ' row silently.
                If Not Me.GetTabType(row, tabKind) Then
                    Continue For
                End If
                Dim sheet As Cells.Worksheet = Task.Workbook.Worksheets(name_)
                If sheet Is Nothing OrElse sheet.Type <> SheetType.Worksheet Then
                    Me.AddError(row, Column.Name, "Worksheet not found!")
                    Continue For
                End If
                If tabNames_.Contains(sheet.Name) Then
                    Me.AddError(row, Column.Name, "Worksheet already defined!")
                    Continue For
                End If
                Dim tab As New TabInfo(sheet)
                ' For entity tabs, a blank CustomID falls back to the worksheet name from the row.
                ' For example, a row "Products" with no id must match an explorable entity type
                ' "Products", compared ignoring case. A failed match is reported on the Name
                ' column.
                If tabKind = TabType.Entity Then
                    tab.CustomID = Me.GetString(row, Column.CustomID, True)
                    If tab.CustomID Is Nothing Then
                        tab.CustomID = name_
                    End If
                    ' Entity types are fetched from the database once, on the first entity row,
                    ' and reused for later rows.
                    If etypes Is Nothing Then
                        etypes = GetEntityTypes()
                    End If
                    If Not etypes.Contains(tab.CustomID) Then
                        Me.AddError(row, Column.Name, "Unrecognized Entity Type!")
                        Continue For
                    End If
                End If
                Dim tabs_ As List(Of TabInfo) = Nothing
                If Not Me.Tabs.TryGetValue(tabKind, tabs_) Then
                    tabs_ = New List(Of TabInfo)()
                    Me.Tabs(tabKind) = tabs_
                End If
                tabs_.Add(tab)
                tabNames_.Add(sheet.Name)
            Next
        End Sub

        ''' <summary>
        ''' Opens its own core session and transaction for the lookup and returns the custom ids in
        ''' a case-insensitive set.
        ''' </summary>
        Private Function GetEntityTypes() As HashSet(Of String)
            Dim result As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            Using New Sydatra.Core.CoreSession
                Using New Sydatra.Core.CoreTransaction
                    For Each et In EntityType.ListExplorable()
                        result.Add(et.CustomId)
                    Next
                End Using
            End Using
            Return result
        End Function

        Private Function GetTabType(row As Integer, ByRef tabKind As TabType) As Boolean
            Dim ttype As String = Me.GetString(row, Column.Type, True)
            If ttype Is Nothing Then
                Return False
            End If
            ' Spaces are removed and case is ignored, so "list items" parses as ListItems.
            ttype = ttype.Replace(" ", String.Empty)
            If Not System.Enum.TryParse(ttype, True, tabKind) Then
                Me.AddError(row, Column.Type, "Unrecognized type!")
                Return False
            End If
            Return True
        End Function

        ''' <summary>
        ''' Accepted tabs grouped by type, in row order. Filled by _Validate and read by
        ''' RegisterLoaders.
        ''' </summary>
        Private Tabs As New Dictionary(Of TabType, List(Of TabInfo))

    End Class
End Namespace
