Imports LorroZa.Core.Extensions

Namespace Handlers
    ''' <summary>
    ''' Provides the ability to import selection lists and items.
    ''' </summary>
    Friend NotInheritable Class SelectionListHandler : Inherits ImportHandler

        ' constructor
        ''' <summary>
        ''' Creates a new instance of the <see cref="SelectionListHandler" /> class.
        ''' </summary>
        ''' <param name="task"></param>
        Friend Sub New(task As ImportTask)
            MyBase.New(task)
        End Sub

        ' methods
        Friend Overrides Sub PreImport(root As XElement)
            Const Script As String =
                "SELECT * FROM [dbo].[Selection_List]"
            PreImportCheck(Script, "Found Selection Lists.")
        End Sub

        Friend Overrides Sub Import(root As XElement)
            Dim list = root.<selectionLists>.<list>
            If Not list.Any() Then Exit Sub

            AddInfo("Importing Selection Lists ...")

            ' execute each and every useful fragment (expects a one-time execution)
            For Each lst In list
                ' Each list runs in its own data session.
                Using New Sydatra.Data.DataSession
                    AddList(lst)
                End Using
            Next
        End Sub

        Private Sub AddList(e As XElement)
            ' resolve
            Dim name = GetString(e.<name>)
            ' Value throws when the type attribute is missing or does not parse, so such a list
            ' fails here.
            Dim type = CType(ParseInteger(e.@type).Value, SelectionListDataType)
            SetAction("Creating Selection List: {0} ...", name)

            ' create
            Dim List = New SelectionList(type, name, GetString(e.<desc>))

            ' config
            If type = SelectionListDataType.Decimal Then
                ' The scale setting is applied only for Decimal lists and only when the attribute
                ' parses. Otherwise the constructor's setting stays.
                Dim value = ParseInteger(e.@scale)
                If value.HasValue Then
                    List.Alter(type, 28, value.Value)
                End If
            End If

            ' cid
            If Not String.IsNullOrWhiteSpace(e.@cid) Then
                List.SetCustomId(e.@cid, False)
            End If

            ' save
            List.Persist()

            ' items
            For Each i In e.<item>
                AddItem(List, i)
            Next

            ' register
            Dim id = Integer.Parse(e.@id)
            Task.RegisterID(Of SelectionList)(id, List.Id)
        End Sub

        Private Sub AddItem(lst As SelectionList, e As XElement)
            Dim name = GetString(e.<name>)
            ' Per-item progress goes to the debug log only, not to SetAction.
            If Log.IsDebugEnabled Then Log.DebugFormat("Adding List Item: {0} ...", name)

            ' create
            Dim itm = New SelectionListItem(
                name,
                e.@value,
                e.@icon)
            ' An item whose disabled attribute is missing is treated as enabled.
            itm.IsDisabled = ParseBoolean(e.@disabled, False)
            lst.Items.Add(itm)

            ' cid
            If Not String.IsNullOrWhiteSpace(e.@cid) Then
                itm.SetCustomId(e.@cid, False)
            End If

            ' register
            Dim id = Integer.Parse(e.@id)
            ' Item ids are registered separately so other imported data can refer to individual
            ' items.
            Task.RegisterID(Of SelectionListItem)(id, itm.Id)
        End Sub

    End Class
End Namespace
