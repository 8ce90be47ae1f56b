Imports System.Text
Imports LorroZa.Core.Files

Namespace Queries

   ''' <summary>
   ''' Provides an "anchored" variant of a <see cref="QueryPalette"/> based on a <see cref="QueryAnchor"/>.
   ''' </summary>
   ''' <remarks>
   ''' <para>
   ''' Anchoring refines the possible results by relating the starting <see cref="EntityType"/> to its ancestors. This results in a simple path consisting
   ''' of a target item followed by one or more ancestors which are designated as "Target", "Ancestor 1", and so on. Each ancestor in the path may be limited
   ''' to specific entity types so that the overall path is similar to "Project > Client > Shipping Plant". Moreover, all of these types (target and ancestors)
   ''' may also be limited to specific <see cref="DocType"/>s such as "Contract", "Activity" or "eMail". Thus the overall anchor may be similar to 
   ''' "Contract/Project > Contract Owner/Client > Shipping Plant".
   ''' </para>
   ''' <para>
   ''' When this class applies an anchor to the palette, it simply adds a corresponding JOIN for each ancestor in the <see cref="QueryFrom"/>, then it applies
   ''' the doc type and entity type filters to the <see cref="QueryWhere"/> based on the alias of the corresponding doc or entity row. The resulting SQL is
   ''' thus only a small step from the original palette template.
   ''' </para>
   ''' </remarks>
   Friend NotInheritable Class AnchoredPalette : Inherits ExpandedPalette

      Private Sub New(template As QueryPalette, anchor As QueryAnchor)
         MyBase.New(template)
         Me.Anchor = If(anchor, New QueryAnchor)
         Me.IsDocTypeTargetable = template.IsDocTypeTargetable
         Me.IsEntTypeTargetable = template.IsEntTypeTargetable

         If Me.IsEntTypeTargetable Then
            Me.MaxDepth = AnchorPath.MaxDepth
         End If

         Me.Expand()
      End Sub

      ''' <summary>
      ''' Returns the template unchanged when it is not expandable, so callers may get back the very
      ''' instance they passed in.
      ''' </summary>
      Friend Shared Function GetPalette(source As QueryPalette, anchor As QueryAnchor) As QueryPalette
         If Not source.IsExpandable Then Return source
         If anchor Is Nothing Then
            anchor = New QueryAnchor
         Else
            ' ExpandAnchor renames and appends nodes on the anchor it is given, so the palette
            ' works on a clone rather than the caller's instance.
            anchor = DirectCast(anchor.Clone, QueryAnchor)
         End If

         ' The cache key includes IsDocTypeTargetable, because that flag adds the file node at
         ' index 0 and shifts every alias.
         Dim key As String = PaletteCache.Instance.GetKey(Of AnchoredPalette)(source.TemplatePath, anchor.GetCacheKey(source.IsDocTypeTargetable))
         Return PaletteCache.Instance.GetObject(Of AnchoredPalette)(key, Function() New AnchoredPalette(source, anchor))
      End Function

      Private Sub Expand()
         ' Must run first: the FROM, WHERE and group steps all read the node count and names it
         ' produces.
         Me.ExpandAnchor()
         Me.ExpandFromSQL()
         Me.ExpandWhereSQL()
         Me.ExpandACLFilter()
         Me.ExpandGroups()
         Me.Release()
      End Sub

      Private Sub ExpandAnchor()
         If Me.IsEntTypeTargetable Then
            Dim i As Integer = 0
            For Each node As QueryAnchor.Node In Me.Anchor
               node.Name = node.GetTypeNames

               If node.Name Is Nothing Then

                  If i = 0 Then
                     node.Name = "Target"
                  Else
                     node.Name = "Ancestor " & i
                  End If
               End If

               i += 1
            Next

            ' An empty anchor still gets a "Target" node, so d0 always has a node.
            If i = 0 Then
               Me.Anchor.Add(New QueryAnchor.Node("Target", Nothing))
               i += 1
            End If

            ' Pads inclusively up to MaxDepth. With one given node and MaxDepth 3 this adds
            ' "Ancestor 1" to "Ancestor 3", giving 4 nodes. Nothing is added when more nodes were
            ' given.
            For n As Integer = i To Me.MaxDepth
               Me.Anchor.Add(New QueryAnchor.Node("Ancestor " & n, Nothing))
            Next
         End If

         If Me.IsDocTypeTargetable Then
            Dim t As EntityType = File.GetEntityType
            If t Is Nothing Then Throw New InvalidOperationException("EntityType 'sys.file' not found!")

            ' Inserted after padding, so the file node is not counted against MaxDepth and pushes
            ' the other nodes to alias d1 and up.
            Me.Anchor.Insert(0, New QueryAnchor.Node(t.Name, {t.Id}))
         End If
      End Sub

      Private Sub ExpandFromSQL()
         Dim sql As New StringBuilder(Me.Template.FromSQL.SQL)
         Dim j As QueryJoin = Me.Template.Join("ancestor")
         ' Aliases below n are expected to come from the template FROM. Each added join links d{i}
         ' to d{i-1}; for 4 nodes without the file node that means joins for i = 1, 2 and 3.
         Dim n As Integer = If(Me.IsDocTypeTargetable, 2, 1)
         For i As Integer = n To Me.Anchor.Count - 1
            sql.AppendLine.Append(String.Format(j.SQL, i, i - 1))
         Next
         Me.FromSQL = New QuerySQL(sql.ToString)
      End Sub

      Private Sub ExpandWhereSQL()
         Dim sql As New StringBuilder
         ' Tracks whether any condition has been written yet, so AND appears only between terms.
         Dim appendAND As Boolean = False

         If Me.Template.WhereSQL IsNot Nothing Then
            sql.Append(Me.Template.WhereSQL.SQL)
            appendAND = True
         End If

         Me.AppendNodeFilters(sql, appendAND)

         If Me.IsDocTypeTargetable Then
            Me.AppendDocTypeFilters(sql, appendAND)
         End If

         Me.WhereSQL = New QuerySQL(sql.ToString)
      End Sub

      Private Sub AppendNodeFilters(sql As StringBuilder, ByRef appendAND As Boolean)
         For n As Integer = 0 To Me.Anchor.Count - 1
            ' A node without type IDs adds no condition.
            If Me.Anchor(n).Count > 0 Then
               Me.AppendAND(sql, appendAND)

               If n > 0 Then
                  ' A missing ancestor (null EntityID) still passes. Node 2 with IDs 5 and 7
                  ' yields "(d2.[EntityID] IS NULL OR d2.[EntityTypeID] IN (5,7))". The target
                  ' node at index 0 must match.
                  sql.Append("(d").Append(n).Append(".[EntityID] IS NULL OR ")
               End If

               sql.Append("d").Append(n).Append(".[EntityTypeID] IN (")

               Dim addComma As Boolean = False
               For Each id As Integer In Me.Anchor(n)
                  If addComma Then
                     sql.Append(",")
                  Else
                     addComma = True
                  End If
                  sql.Append(id)
               Next

               sql.Append(")")
               If n > 0 Then sql.Append(")")
            End If
         Next
      End Sub

      Private Sub AppendDocTypeFilters(sql As StringBuilder, ByRef appendAND As Boolean)
         If Me.Anchor.DocTypes.Count > 0 Then
            Me.AppendAND(sql, appendAND)
            sql.Append("d0file.[DocTypeID] IN (")

            Dim addComma As Boolean = False
            For Each id As Integer In Me.Anchor.DocTypes
               If addComma Then
                  sql.Append(",")
               Else
                  addComma = True
               End If
               sql.Append(id)
            Next

            sql.Append(")")
         End If
      End Sub

      Private Sub AppendAND(sql As StringBuilder, ByRef appendAND As Boolean)
         If appendAND Then
            sql.AppendLine.Append("AND ")
         Else
            appendAND = True
         End If
      End Sub

      Private Sub ExpandACLFilter()
         If Me.Template.ACLFilter IsNot Nothing Then
            Me.ACLFilter = New QuerySQL(Me.Template.ACLFilter.ApplyDepth)
         End If
      End Sub

      Private Sub ExpandGroups()
         Dim n As Integer = 0

         For Each node As QueryAnchor.Node In Me.Anchor
            ' The alias d{n} matches the node index used in the FROM and WHERE.
            Dim a As String = String.Format("d{0}", n)
            Dim t As IList(Of EntityType) = node.GetEntityTypes

            ' Without types, groups are labelled by node name. Otherwise each type gets its own
            ' set of groups, labelled by type name.
            If t.Count = 0 Then
               For Each g As ColumnGroup In Me.Template.GetGroups(n, Nothing, False)
                  Me.ExpandGroup(g, a, n, node.Name, Nothing)
               Next
            Else
               For Each u As EntityType In t
                  For Each g As ColumnGroup In Me.Template.GetGroups(n, u, False)
                     Me.ExpandGroup(g, a, n, u.Name, u)
                  Next
               Next
            End If

            n += 1
         Next
      End Sub

   End Class

End Namespace
