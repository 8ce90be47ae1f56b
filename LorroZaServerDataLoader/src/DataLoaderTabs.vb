' Reads the "(tabs)" configuration worksheet and turns its rows into loaders registered on the
' task. Each row names a worksheet of the workbook and the kind of data that worksheet holds. Init
' builds the reader, runs validation, and then calls RegisterLoaders, which walks the Tabs map in
' a fixed order. Only OnValidate fills Tabs. Rows with problems are marked with errors and left
' out of the map, so they never get a loader. Init returns the error count to its caller.
Imports Aspose.Cells
Imports Sydatra.Data
Imports Sydatra.Data.Entities
Imports LorroZa.Core
Imports Loaders = LorroZa.Server.DataLoader.Loaders
Imports Sydatra.Server.Utilities

Friend NotInheritable Class DataLoaderTabs
    Inherits DataLoader

    ''' <summary>
    ''' Column positions on the configuration sheet are 0 Skip, 1 Name, 2 Type and 3 CustomID; the
    ''' AddError calls use these same numbers directly.
    ''' </summary>
    Private Enum Column As Integer
        Skip
        Name
        [Type]
        CustomID
    End Enum

    ''' <summary>
    ''' Singular and plural spellings share a value, so either one parses to the same kind. List
    ''' maps to ListData (8), not to Lists (2).
    ''' </summary>
    Private Enum TabType
        Group = 0
        Groups = 0
        User = 1
        Users = 1
        Lists = 2
        ListItems = 3
        Extension = 4
        Extensions = 4
        Column = 5
        Columns = 5
        Entity = 6
        Entities = 6
        File = 7
        Files = 7
        ListData = 8
        [List] = 8
        Tag = 9
        Tags = 9
        Expression = 10
        Expressions = 10
    End Enum

    ''' <summary>
    ''' Describes one configured worksheet. CustomID is set only for Entity tabs, from the CustomID
    ''' column or else from the tab name.
    ''' </summary>
    Private NotInheritable Class TabInfo

        Friend CustomID As String

        Friend ReadOnly Worksheet As Worksheet

        Friend Sub New(ws As Worksheet)
            Worksheet = ws
        End Sub
    End Class

    ''' <summary>
    ''' Holds the configured tabs grouped by kind, in sheet row order.
    ''' </summary>
    Private ReadOnly Tabs As New Dictionary(Of TabType, List(Of TabInfo))

    Private Sub New(task As DataLoaderTask, worksheet As Worksheet)
        MyBase.New(task, worksheet)
    End Sub

#Region " Init "
    ''' <summary>
    ''' Returns the number of configuration errors. A missing or non-worksheet "(tabs)" sheet counts
    ''' as one error and registers nothing.
    ''' </summary>
    Friend Shared Function Init(task As DataLoaderTask) As Integer
        Dim ws = task.Workbook.Worksheets("(tabs)")
        If ws Is Nothing OrElse ws.Type <> SheetType.Worksheet Then

            task.LogError("Configuration worksheet not found!")
            Return 1
        End If

        Dim worker As New DataLoaderTabs(task, ws)
        Dim errorCount = worker.Validate()
        ' Registration reads Tabs, which is empty until OnValidate has filled it.
        worker.RegisterLoaders()

        Return errorCount
    End Function
#End Region

#Region " Register Loaders "
    ''' <summary>
    ''' Registers loaders kind by kind in the order below, and the task validates and imports them
    ''' in this same order. Tags and expressions come first, then groups and users, then the model
    ''' kinds.
    ''' </summary>
    Private Sub RegisterLoaders()

        Dim tabList As List(Of TabInfo) = Nothing

        If Tabs.TryGetValue(TabType.Tag, tabList) Then
            For Each tab In tabList
                Task.RegisterLoader(New Loaders.TagLoader(Task, tab.Worksheet))
            Next
        End If

        If Tabs.TryGetValue(TabType.Expression, tabList) Then
            For Each tab In tabList
                Task.RegisterLoader(New Loaders.ExpressionLoader(Task, tab.Worksheet))
            Next
        End If

        If Tabs.TryGetValue(TabType.Group, tabList) Then
            For Each tab In tabList
                Task.RegisterLoader(New Loaders.GroupLoader(Task, tab.Worksheet))
            Next
        End If

        If Tabs.TryGetValue(TabType.User, tabList) Then
            For Each tab In tabList
                Task.RegisterLoader(New Loaders.UserLoader(Task, tab.Worksheet))
            Next
        End If

        ' Any list, list item, extension or column tab sets UpdateModel, so the task rebuilds
        ' views after import.
        If Tabs.TryGetValue(TabType.Lists, tabList) Then
            Task.UpdateModel = True
            For Each tab In tabList
                Task.RegisterLoader(New Loaders.ListLoader(Task, tab.Worksheet))
            Next
        End If

        If Tabs.TryGetValue(TabType.ListItems, tabList) Then
            Task.UpdateModel = True
            For Each tab In tabList
                Task.RegisterLoader(New Loaders.ListItemLoader(Task, tab.Worksheet))
            Next
        End If

        If Tabs.TryGetValue(TabType.Extension, tabList) Then
            Task.UpdateModel = True
            For Each tab In tabList
                Task.RegisterLoader(New Loaders.ExtensionLoader(Task, tab.Worksheet))
            Next
        End If

        If Tabs.TryGetValue(TabType.Column, tabList) Then
            Task.UpdateModel = True
            For Each tab In tabList
                Task.RegisterLoader(New Loaders.ColumnLoader(Task, tab.Worksheet))
            Next
        End If

        ' Entity, file and list data tabs get loaders only when UpdateModel is still false at this
        ' point. A workbook that also has any model tab therefore registers none of them.
        If Task.UpdateModel = False Then

            If Tabs.TryGetValue(TabType.Entity, tabList) Then
                For Each tab In tabList
                    Task.RegisterLoader(New Loaders.EntityLoader(Task, tab.Worksheet, tab.CustomID))
                Next
            End If

            If Tabs.TryGetValue(TabType.File, tabList) Then
                For Each tab In tabList
                    Task.RegisterLoader(New Loaders.FileLoader(Task, tab.Worksheet))
                Next
            End If

            If Tabs.TryGetValue(TabType.ListData, tabList) Then
                For Each tab In tabList
                    Task.RegisterLoader(New Loaders.ListDataLoader(Task, tab.Worksheet))
                Next
            End If
        End If
    End Sub
#End Region

    ''' <summary>
    ''' The configuration sheet itself imports nothing; its rows take effect through the loaders
    ''' registered above.
    ''' </summary>
    Protected Overrides Sub OnImport()

    End Sub

    ''' <summary>
    ''' Reads each row from 1 to MaxDataRow; row 0 is never read. Rows with anything in the Skip
    ''' column, a blank name or a blank type are passed over without error. Bad types, missing
    ''' sheets, repeats and unknown entity types add an error at the row and leave it out of Tabs.
    ''' </summary>
    Protected Overrides Sub OnValidate()
        Dim entityTypes As HashSet(Of String) = Nothing
        Dim knownTabs As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim kind As TabType

        For Row As Integer = 1 To MaxDataRow

            If GetString(Row, 0, True) IsNot Nothing Then
                Continue For
            End If

            Dim tabName = GetString(Row, Column.Name, False)
            If tabName Is Nothing Then
                Continue For
            End If

            ' Make sure it's a type we like ...

            If GetTabType(Row, kind) = False Then
                Continue For
            End If

            ' Make sure the worksheet exists ...

            Dim ws = Task.Workbook.Worksheets(tabName)
            If ws Is Nothing OrElse ws.Type <> SheetType.Worksheet Then

                AddError(Row, 1, "Worksheet not found!")
                Continue For
            End If

            ' Make sure it's not already defined ...

            If knownTabs.Contains(ws.Name) Then
                AddError(Row, 1, "Worksheet already defined!")
                Continue For
            End If

            Dim tab As New TabInfo(ws)

            ' For Entity tabs, get the Entity Type description ...

            If kind = TabType.Entity Then

                ' Example: Name "Staff", Type "Entities" and a blank CustomID give kind Entity and
                ' CustomID "Staff", which must then be an explorable entity type.
                tab.CustomID = GetString(Row, 3, True)

                If tab.CustomID Is Nothing Then
                    tab.CustomID = tabName
                End If

                ' Entity types are fetched once, on the first Entity row, and reused for every
                ' later row.
                If entityTypes Is Nothing Then
                    entityTypes = GetEntityTypes()
                End If

                If entityTypes.Contains(tab.CustomID) = False Then

                    AddError(Row, 1, "Unrecognized Entity Type!")
                    Continue For
                End If
            End If

            Dim tabList As List(Of TabInfo) = Nothing
            If Tabs.TryGetValue(kind, tabList) = False Then

                tabList = New List(Of TabInfo)
                Tabs(kind) = tabList
            End If

            tabList.Add(tab)
            knownTabs.Add(ws.Name)
        Next
    End Sub

    ''' <summary>
    ''' Collects the CustomId of every explorable entity type inside its own data session, for
    ''' case-insensitive lookup.
    ''' </summary>
    Private Function GetEntityTypes() As HashSet(Of String)

        Dim codes As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Using New DataSession
            For Each item As EntityType In EntityType.ListExplorable
                codes.Add(item.CustomId)
            Next
        End Using

        Return codes
    End Function


    ''' <summary>
    ''' Parses the Type column into kind. A blank cell returns False with no error, while an unknown
    ''' word returns False and flags column 2.
    ''' </summary>
    Private Function GetTabType(row As Integer, ByRef kind As TabType) As Boolean

        Dim s = GetString(row, Column.Type, True)
        If s Is Nothing Then
            Return False
        End If

        ' Spaces are removed and case is ignored, so "List Items" parses as ListItems (3) and
        ' "tags" parses as Tag. TryParse also accepts a number, such as "5" for Column.
        s = s.Replace(" ", String.Empty)

        If [Enum].TryParse(s, True, kind) = False Then
            AddError(row, 2, "Unrecognized type!")
            Return False
        End If

        Return True
    End Function


End Class
