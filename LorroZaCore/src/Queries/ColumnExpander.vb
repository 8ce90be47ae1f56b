' Turns an XML column element that describes an extension field into query columns and joins
' registered on a shared ExpandedPalette. ExpandColumn is the only entry point: it makes sure the
' extension join exists, then dispatches on the ct attribute to a type-specific expander. Each
' expander fills a column's SQL by String.Format over a template taken from the matching
' ColumnGroup. Every column and join is keyed by an ID built from prefix, extension ID and column
' ID, and is created only when the palette does not already hold that ID; either way the calling
' node and path are then recorded on the column with AddSource. Entity and user references extend
' the prefix, path and name prefix and call back into the palette to expand the linked groups, so
' expansion recurses through the palette.
Imports Sydatra.Data.Entities
Imports LorroZa.Core.Query

Namespace Queries

    Friend NotInheritable Class ColumnExpander

        ''' <summary>
        ''' Shared store of columns and joins; its indexer and Join return Nothing for an ID not yet
        ''' held, which every expander checks so that each column or join is added once.
        ''' </summary>
        Private ReadOnly Palette As ExpandedPalette

        Friend Sub New(ByVal pal As ExpandedPalette)
            Me.Palette = pal
        End Sub

#Region " -- Expansion Methods -- "

        ''' <summary>
        ''' The category is a bit set each expander widens with Or: 512 for extension columns, 4 for
        ''' single-list labels, 8 for single-list icons and values, 16 for multi-list items, 1024
        ''' for multi-list labels, 32 for columns reached through an entity link, and 64 and 2048
        ''' for user links.
        ''' </summary>
        Friend Sub ExpandColumn(ByVal col As Xml.Linq.XElement, _
                                ByVal grp As ColumnGroup, _
                                ByVal joinIDs As List(Of String), ByVal path As List(Of String), _
                                ByVal prefix As String, ByVal category As Integer, ByVal depth As Integer, _
                                ByVal nodeName As String, ByVal namePrefix As String)

            ' Expand an extension instance.

            Dim eid As String = col.@ex
            ' For prefix "t" and ex "3" the join ID is "t_ext3", and every column of that
            ' extension shares it, so the join is created once.
            Dim jid As String = String.Format("{0}_ext{1}", prefix, eid)
            ' Reassigning the ByVal parameter leaves the caller's variable untouched; the returned
            ' list carries this join into the JoinIDs of every column made below.
            joinIDs = Palette.AddItem(joinIDs, jid)
            If Palette.Join(jid) Is Nothing Then
                Dim jn As QueryJoin = grp.Join("ext")
                Palette.AddJoin(New QueryJoin(jid, jn.SQL, prefix, eid, col.@tn))
                ' Metadata columns are expanded only when the extension join is first created, so
                ' a second column of the same extension does not repeat them; their prefix drops
                ' the underscore, e.g. "text3".
                If col.@ld IsNot Nothing Then
                    Palette.ExpandBasicGroup(grp.Group("Metadata"), joinIDs, path, String.Format("{0}ext{1}", prefix, eid), category Or 512, depth, nodeName, Nothing, namePrefix, True)
                End If
            End If

            ' Any ct not listed here, including decimal, falls through to ExpandDataColumn, which
            ' picks its template by ct within the Data group.
            Select Case col.@ct
                Case "boolean" : ExpandBoolean(col, grp.Group("Boolean"), joinIDs, path, prefix, category, depth, nodeName, namePrefix)
                Case "multi" : ExpandMSL(col, grp.Group("MSL"), joinIDs, path, prefix, category, depth, nodeName, namePrefix)
                Case "single" : ExpandSSL(col, grp.Group("SSL"), joinIDs, path, prefix, category, depth, nodeName, namePrefix)
                Case "entity" : ExpandEntityRef(col, grp.Group("Entity"), joinIDs, path, prefix, category, depth, nodeName, namePrefix)
                Case "user" : ExpandUserRef(col, grp.Group("UserField"), joinIDs, path, prefix, category, depth, nodeName, namePrefix)
                Case Else : ExpandDataColumn(col, grp.Group("Data"), joinIDs, path, prefix, category, depth, nodeName, namePrefix)
            End Select

        End Sub

        Private Sub ExpandDataColumn(ByVal col As Xml.Linq.XElement, _
                                     ByVal grp As ColumnGroup, _
                                     ByVal joinIDs As List(Of String), ByVal path As List(Of String), _
                                     ByVal prefix As String, ByVal category As Integer, ByVal depth As Integer, _
                                     ByVal nodeName As String, ByVal namePrefix As String)

            Dim eid As String = col.@ex
            Dim pid As String = col.@id

            ' For example, prefix "t", ex "3" and id "7" give "t_ext3_col7"; when the same element
            ' is expanded from another node, that column is reused and only gains a source.
            Dim qcid As String = String.Format("{0}_ext{1}_col{2}", prefix, eid, pid)
            Dim qc As QueryColumn = Palette(qcid)

            If qc Is Nothing Then

                ' Add a new column.

                Dim qcs As QueryColumn = grp(col.@ct)
                Dim nm As String = Palette.AddPrefix(namePrefix, col.@n)
                qc = New QueryColumn(qcid, category Or 512, depth, Palette.IsEntTypeTargetable, qcs, nm)
                ' The data templates take {0} prefix, {1} extension ID and {2} the cn attribute.
                qc.ColumnSQL = String.Format(qcs.ColumnSQL, prefix, eid, col.@cn)
                qc.FilterSQL = String.Format(qcs.FilterSQL, prefix, eid, col.@cn)
                qc.OrderBySQL = String.Format(qcs.OrderBySQL, prefix, eid, col.@cn)
                ' Decimal filters get precision 28 and a scale taken from dp; Integer.Parse throws
                ' if dp is absent or not an integer.
                If col.@ct = "decimal" Then
                    qc.FilterSize = 28
                    qc.FilterScale = Integer.Parse(col.@dp)
                End If
                qc.Format = col.@f
                qc.JoinIDs.AddRange(joinIDs)
                Palette.AddColumn(qc)

            End If

            ' This runs for new and existing columns alike, so a column reached along several
            ' paths records each of them.
            qc.AddSource(nodeName, path)

        End Sub

        ''' <summary>
        ''' A boolean becomes two columns, an icon and a label, built from the Icon and Label
        ''' templates; the i and l attributes supply the text that each template receives as {3}.
        ''' </summary>
        Private Sub ExpandBoolean(ByVal col As Xml.Linq.XElement, _
                                  ByVal grp As ColumnGroup, _
                                  ByVal joinIDs As List(Of String), ByVal path As List(Of String), _
                                  ByVal prefix As String, ByVal category As Integer, ByVal depth As Integer, _
                                  ByVal nodeName As String, ByVal namePrefix As String)

            Dim qc As QueryColumn

            ' Add the icon column.

            Dim eid As String = col.@ex
            Dim pid As String = col.@id

            Dim qcid As String = String.Format("{0}_ext{1}_col{2}_icon", prefix, eid, pid)
            qc = Palette(qcid)
            If qc Is Nothing Then
                ' The category already carries 512 here because AddBoolColumn uses the value
                ' exactly as given.
                qc = AddBoolColumn(col, qcid, col.@i, grp("Icon"), joinIDs, prefix, category Or 512, depth, namePrefix)
            End If
            qc.AddSource(nodeName, path)

            ' Add the label column.

            qcid = String.Format("{0}_ext{1}_col{2}_label", prefix, eid, pid)
            qc = Palette(qcid)
            If qc Is Nothing Then
                qc = AddBoolColumn(col, qcid, col.@l, grp("Label"), joinIDs, prefix, category Or 512, depth, namePrefix)
            End If
            qc.AddSource(nodeName, path)

        End Sub

        ''' <summary>
        ''' The Name of the src template is formatted with the column's n attribute, and its SQL
        ''' templates with prefix, extension ID, cn and the quoted value.
        ''' </summary>
        Private Function AddBoolColumn(ByVal col As Xml.Linq.XElement, _
                                       ByVal qcID As String, ByVal val As String, ByVal src As QueryColumn, _
                                       ByVal joinIDs As List(Of String), _
                                       ByVal prefix As String, ByVal category As Integer, ByVal depth As Integer, _
                                       ByVal namePrefix As String) As QueryColumn

            ' Add the specified boolean column.

            Dim nm As String = Palette.AddPrefix(namePrefix, String.Format(src.Name, col.@n))

            Dim qc As New QueryColumn(qcID, category, depth, Palette.IsEntTypeTargetable, src, nm)

            Dim exid As String = col.@ex
            Dim pid As String = col.@id

            ' Single quotes are doubled so the value can sit inside a SQL string literal, e.g.
            ' It's becomes It''s; null or blank values are passed on as they are.
            If Not String.IsNullOrWhiteSpace(val) Then val = val.Replace("'", "''")

            qc.ColumnSQL = String.Format(src.ColumnSQL, prefix, exid, col.@cn, val)
            qc.FilterSQL = String.Format(src.FilterSQL, prefix, exid, col.@cn, val)
            qc.OrderBySQL = String.Format(src.OrderBySQL, prefix, exid, col.@cn, val)
            ' The list query is formatted with the column ID, not the cn attribute.
            If Not String.IsNullOrWhiteSpace(src.ListSQL) Then qc.ListSQL = String.Format(src.ListSQL, pid)
            qc.JoinIDs.AddRange(joinIDs)

            Palette.AddColumn(qc)

            Return qc

        End Function

        ''' <summary>
        ''' Nothing is added when the column has no sl attribute. Otherwise one list join and three
        ''' columns share the base ID: a label column (category Or 4), plus icon and value columns
        ''' (category Or 8) that reuse the label's list query.
        ''' </summary>
        Private Sub ExpandSSL(ByVal col As Xml.Linq.XElement, _
                              ByVal grp As ColumnGroup, _
                              ByVal joinIDs As List(Of String), ByVal path As List(Of String), _
                              ByVal prefix As String, ByVal category As Integer, ByVal depth As Integer, _
                              ByVal nodeName As String, ByVal namePrefix As String)

            Dim qc As QueryColumn

            If col.@sl IsNot Nothing Then

                ' Make sure that the list is available.

                Dim eid As String = col.@ex
                Dim pid As String = col.@id

                Dim qcid As String = String.Format("{0}_ext{1}_col{2}", prefix, eid, pid)
                ' Adding the join ID before the columns are built puts the list join into each of
                ' their JoinIDs.
                joinIDs = Palette.AddItem(joinIDs, qcid)

                If Palette.Join(qcid) Is Nothing Then
                    Dim jn As QueryJoin = grp.Join("list")
                    ' The list join template receives prefix, extension ID, column ID and cn.
                    Palette.AddJoin(New QueryJoin(qcid, jn.SQL, prefix, eid, pid, col.@cn))
                End If

                ' Add the label column.

                qcid = String.Format("{0}_ext{1}_col{2}", prefix, eid, pid)
                Dim lbl As QueryColumn = Palette(qcid)
                If lbl Is Nothing Then
                    lbl = AddListColumn(col, qcid, grp("Label"), joinIDs, prefix, category Or 4, depth, namePrefix)
                End If
                lbl.AddSource(nodeName, path)

                ' Add the icon column.

                qcid = String.Format("{0}_ext{1}_col{2}_icon", prefix, eid, pid)
                qc = Palette(qcid)
                If qc Is Nothing Then
                    qc = AddListColumn(col, qcid, grp("Icon"), joinIDs, prefix, category Or 8, depth, namePrefix)
                    ' This replaces whatever list query the Icon template produced with the
                    ' label's, and happens only when the column is first made.
                    qc.ListSQL = lbl.ListSQL
                End If
                qc.AddSource(nodeName, path)

                ' Add a value column.

                qcid = String.Format("{0}_ext{1}_col{2}_value", prefix, eid, pid)
                qc = Palette(qcid)
                If qc Is Nothing Then
                    ' The lt attribute holds the numeric list data type, and Integer.Parse throws
                    ' if it is missing; formatting the enum value gives its name, so the template
                    ' key becomes "Value/" followed by that name, or by the bare number for a
                    ' value outside the enum.
                    Dim t As Extensions.SelectionListDataType = CType(Integer.Parse(col.@lt), Extensions.SelectionListDataType)
                    qc = AddListColumn(col, qcid, grp(String.Format("Value/{0}", t)), joinIDs, prefix, category Or 8, depth, namePrefix)
                    qc.ListSQL = lbl.ListSQL
                End If
                qc.AddSource(nodeName, path)

            End If

        End Sub

        ''' <summary>
        ''' For list columns, the display and order templates take the column ID, a font size and a
        ''' line spacing, while the filter template takes cn instead.
        ''' </summary>
        Private Function AddListColumn(ByVal col As Xml.Linq.XElement, _
                                       ByVal qcID As String, ByVal src As QueryColumn, _
                                       ByVal joinIDs As List(Of String), ByVal prefix As String, _
                                       ByVal category As Integer, ByVal depth As Integer, _
                                       ByVal namePrefix As String) As QueryColumn

            ' Add the specified list column.

            Dim nm As String = Palette.AddPrefix(namePrefix, String.Format(src.Name, col.@n))

            Dim qc As New QueryColumn(qcID, category, depth, Palette.IsEntTypeTargetable, src, nm)

            Dim exid As String = col.@ex
            Dim pid As String = col.@id

            Dim fontSize As Integer = 0
            Dim lineSpacing As Integer = 0
            ' Without ls, both values stay 0; with it, the font size is fixed at 28 and the
            ' spacing is parsed from ls.
            If col.@ls IsNot Nothing Then
                fontSize = 28
                lineSpacing = Integer.Parse(col.@ls)
            End If

            qc.ColumnSQL = String.Format(src.ColumnSQL, prefix, exid, pid, fontSize, lineSpacing)
            qc.FilterSQL = String.Format(src.FilterSQL, prefix, exid, col.@cn)
            qc.OrderBySQL = String.Format(src.OrderBySQL, prefix, exid, pid, fontSize, lineSpacing)
            ' The list query receives the sl attribute as {0}.
            If Not String.IsNullOrWhiteSpace(src.ListSQL) Then qc.ListSQL = String.Format(src.ListSQL, col.@sl)
            qc.JoinIDs.AddRange(joinIDs)

            Palette.AddColumn(qc)

            Return qc

        End Function

        ''' <summary>
        ''' A multi-select list expands to one icon column and one item column for each list item,
        ''' plus an optional labels column; nothing is added without an sl attribute.
        ''' </summary>
        Private Sub ExpandMSL(ByVal col As Xml.Linq.XElement, _
                              ByVal grp As ColumnGroup, _
                              ByVal joinIDs As List(Of String), ByVal path As List(Of String), _
                              ByVal prefix As String, ByVal category As Integer, ByVal depth As Integer, _
                              ByVal nodeName As String, ByVal namePrefix As String)

            If col.@sl IsNot Nothing Then

                Dim eid As String = col.@ex
                Dim pid As String = col.@id

                ' Get the selection list to use.

                Dim list As Xml.Linq.XElement = col.Document.Root.Elements("lists").Elements("list").First(Function(l) l.@id = col.@sl)

                ' Load the Icon columns.

                Dim qc As QueryColumn = grp("Icon")
                ' Items come from the list under the document root's lists element whose id equals
                ' sl; First throws when no list matches, before any column is added.
                For Each it As Xml.Linq.XElement In list.Elements("item")

                    ' Get the column to use.

                    Dim qcid As String = String.Format("{0}_ext{1}_col{2}_icon{3}", prefix, eid, pid, it.@id)
                    ' Each item adds its own ID to the suffix, e.g. "t_ext3_col7_icon12" for item
                    ' 12, so distinct items get distinct columns.
                    Dim qcc As QueryColumn = Palette(qcid)
                    If qcc Is Nothing Then

                        ' Add the required column.

                        Dim nm As String = Palette.AddPrefix(namePrefix, String.Format(qc.Name, col.@n, it.@l))
                        qcc = New QueryColumn(qcid, category Or 16, depth, Palette.IsEntTypeTargetable, qc, nm)

                        ' Icon templates receive the item's n and m attributes as {3} and {4}, and
                        ' only the display template also gets the item's i attribute as {5}.
                        qcc.ColumnSQL = String.Format(qc.ColumnSQL, prefix, eid, col.@cn, it.@n, it.@m, it.@i)
                        qcc.FilterSQL = String.Format(qc.FilterSQL, prefix, eid, col.@cn, it.@n, it.@m)
                        qcc.OrderBySQL = String.Format(qc.OrderBySQL, prefix, eid, col.@cn, it.@n, it.@m)

                        qcc.JoinIDs.AddRange(joinIDs)

                        Palette.AddColumn(qcc)

                    End If
                    qcc.AddSource(nodeName, path)

                Next

                ' Load the Item columns.

                qc = grp("Item")
                ' Item columns repeat the icon pass with the Item template, an _item suffix and no
                ' {5} argument.
                For Each it As Xml.Linq.XElement In list.Elements("item")

                    ' Get the column to use.

                    Dim qcid As String = String.Format("{0}_ext{1}_col{2}_item{3}", prefix, eid, pid, it.@id)
                    Dim qcc As QueryColumn = Palette(qcid)
                    If qcc Is Nothing Then

                        ' Add the required column.

                        Dim nm As String = Palette.AddPrefix(namePrefix, String.Format(qc.Name, col.@n, it.@l))
                        qcc = New QueryColumn(qcid, category Or 16, depth, Palette.IsEntTypeTargetable, qc, nm)

                        qcc.ColumnSQL = String.Format(qc.ColumnSQL, prefix, eid, col.@cn, it.@n, it.@m)
                        qcc.FilterSQL = String.Format(qc.FilterSQL, prefix, eid, col.@cn, it.@n, it.@m)
                        qcc.OrderBySQL = String.Format(qc.OrderBySQL, prefix, eid, col.@cn, it.@n, it.@m)

                        qcc.JoinIDs.AddRange(joinIDs)

                        Palette.AddColumn(qcc)

                    End If
                    qcc.AddSource(nodeName, path)

                Next

                ' Load the Labels column.

                qc = grp("Labels")
                ' The labels column is optional: when the group's Labels lookup gives Nothing, it
                ' is skipped.
                If qc IsNot Nothing Then

                    ' This column takes the bare base ID, the same form used for single-list label
                    ' columns.
                    Dim qcid As String = String.Format("{0}_ext{1}_col{2}", prefix, eid, pid)
                    Dim qcc As QueryColumn = Palette(qcid)

                    If qcc Is Nothing Then

                        ' Add the required column.

                        Dim nm As String = Palette.AddPrefix(namePrefix, String.Format(qc.Name, col.@n))
                        qcc = New QueryColumn(qcid, category Or 1024, depth, Palette.IsEntTypeTargetable, qc, nm)

                        qcc.ColumnSQL = String.Format(qc.ColumnSQL, prefix, eid, col.@cn, col.@sl)
                        ' A single SQL expression, formatted with the sl attribute as {3}, serves
                        ' for display, filtering and ordering.
                        qcc.FilterSQL = qcc.ColumnSQL
                        qcc.OrderBySQL = qcc.ColumnSQL

                        qcc.JoinIDs.AddRange(joinIDs)

                        Palette.AddColumn(qcc)

                    End If

                    qcc.AddSource(nodeName, path)

                End If

            End If

        End Sub

        ''' <summary>
        ''' Entity links are followed only when the category lacks bit 32; the nested expansion
        ''' below is started with category 32 alone, dropping the caller's other bits.
        ''' </summary>
        Private Sub ExpandEntityRef(ByVal col As Xml.Linq.XElement, _
                                    ByVal grp As ColumnGroup, _
                                    ByVal joinIDs As List(Of String), ByVal path As List(Of String), _
                                    ByVal prefix As String, ByVal category As Integer, ByVal depth As Integer, _
                                    ByVal nodeName As String, ByVal namePrefix As String)

            ' Expand the link to an entity.

            If (category And 32) = 0 Then

                Dim eid As String = col.@ex
                Dim pid As String = col.@id

                Dim jid As String = String.Format("{0}_ext{1}_col{2}", prefix, eid, pid)
                joinIDs = Palette.AddItem(joinIDs, jid)
                If Palette.Join(jid) Is Nothing Then
                    Dim jn As QueryJoin = grp.Join("ent")
                    Palette.AddJoin(New QueryJoin(jid, jn.SQL, prefix, eid, pid, col.@cn))
                End If

                path = Palette.AddItem(path, col.@n)
                ' Nested names drop the underscores: prefix "t", ex "3" and id "7" give the join
                ' "t_ext3_col7" but the child prefix "text3col7".
                prefix = String.Format("{0}ext{1}col{2}", prefix, eid, pid)
                namePrefix = Palette.AddPrefix(namePrefix, col.@n)

                ' Without an a attribute, the groups for any entity type are expanded; otherwise a
                ' is a comma-separated list of entity type IDs, and the groups of each listed type
                ' are expanded.
                If col.@a Is Nothing Then

                    ' Link to any entity.

                    For Each g As ColumnGroup In Palette.Template.GetGroups(depth, Nothing, True)
                        Palette.ExpandGroup(g, joinIDs, path, prefix, 32, depth, nodeName, Nothing, namePrefix)
                    Next

                Else

                    ' Link only to specific entity type(s).

                    Dim ets As New List(Of EntityType)
                    Dim sids As String() = col.@a.Split(","c)
                    For Each sid As String In sids
                        Dim etid As Integer = CInt(sid)
                        ' All types are loaded before any linked group is expanded, so an ID that
                        ' CInt cannot convert throws before any group is expanded for this link.
                        ets.Add(PersistableBase(Of EntityType, Integer).Load(etid))
                    Next

                    For Each et As EntityType In ets
                        For Each g As ColumnGroup In Palette.Template.GetGroups(depth, et, True)
                            Palette.ExpandGroup(g, joinIDs, path, prefix, 32, depth, nodeName, et, namePrefix)
                        Next
                    Next

                End If

            End If

        End Sub

        ''' <summary>
        ''' User links have no bit-32 check. They add their join and extend path, prefix and name
        ''' prefix as entity links do, then expand this same group's basic columns under the new
        ''' prefix with bits 64 and 2048 added.
        ''' </summary>
        Private Sub ExpandUserRef(ByVal col As Xml.Linq.XElement, _
                                  ByVal grp As ColumnGroup, _
                                  ByVal joinIDs As List(Of String), ByVal path As List(Of String), _
                                  ByVal prefix As String, ByVal category As Integer, ByVal depth As Integer, _
                                  ByVal nodeName As String, ByVal namePrefix As String)

            Dim eid As String = col.@ex
            Dim pid As String = col.@id

            Dim jid As String = String.Format("{0}_ext{1}_col{2}", prefix, eid, pid)
            joinIDs = Palette.AddItem(joinIDs, jid)
            If Palette.Join(jid) Is Nothing Then
                Dim jn As QueryJoin = grp.Join("user")
                Palette.AddJoin(New QueryJoin(jid, jn.SQL, prefix, eid, pid, col.@cn))
            End If

            ' These reassignments are local to this call; the caller's path and prefixes are
            ' unchanged after it returns.
            path = Palette.AddItem(path, col.@n)
            prefix = String.Format("{0}ext{1}col{2}", prefix, eid, pid)
            namePrefix = Palette.AddPrefix(namePrefix, col.@n)

            Palette.ExpandBasicGroup(grp, joinIDs, path, prefix, category Or 64 Or 2048, depth, nodeName, Nothing, namePrefix, True)

        End Sub

#End Region

    End Class

End Namespace
