Imports Sydatra.Core.Internals
Imports Sydatra.Data
Imports Sydatra.Rules.Internals
Imports LorroZa.Core.Rules.Queries

''' <summary>
''' The SQL that a for-each-entity rule's select builds: its where and order-by terms, compiled by
''' EntityRuleEngine, handed to the rule's query as the action hands them.
''' </summary>
Public Class ForEachQueryTests

    Public Sub New()
        Installed.InitFactory()
    End Sub

    Private Shared Function Compile(script As String) As TreeNode
        Dim rules = EntityRuleEngine.Instance.Compile(New RuleSource(Nothing, "test", "<rules>" & script & "</rules>"))
        ' Takes the first action under the root, which is the for-each-entity here, and returns
        ' its select term's node, so the script must hold that action first.
        Return rules.Node.SubActions(0).Node.GetTerm("select").Node
    End Function

    <Fact>
    Public Sub ForEachEntitySelectBuildsItsFilterAncestorJoinsAndOrder()
        Using New CoreSession()
            Dim sel = Compile("<for-each-entity global=""true"" max=""10""><select>
                                 <where><and>
                                   <contains><entity get=""name""/><string value=""O'Brien""/></contains>
                                   <eq><entity get=""type"" depth=""1""/><string value=""Client""/><string value=""Vendor""/></eq>
                                 </and></where>
                                 <order-by><entity get=""created-date"" direction=""Descending""/></order-by>
                               </select><log text=""x""/></for-each-entity>")

            ' The 10 passed here shows up as TOP (10) in the SQL below, matching the max of the
            ' script.
            Dim q As New EntityQuery(New EntityContext(New EntityContextArgs()), Nothing, True, True, False, 10)
            ' The where node's only sub-term is the and, handed to the query as the action hands
            ' it.
            q.Where(sel.GetTerm("where").Node.SubTerms(0))
            q.OrderBy(DirectCast(sel.GetTerm("order-by").Node.SubTerms(0), EntityTerm))

            ' Depth 1 on type adds left joins to the parent e1 and its type et1, and the eq with
            ' two strings becomes IN. The apostrophe in O'Brien is doubled, contains becomes a
            ' LIKE through EscapeLike with ESCAPE '~', and the order adds EntityID after the
            ' descending date. Both sides are reduced to LF, so the file's line endings do not
            ' matter.
            Assert.Equal(
"SELECT TOP (10) e0.[EntityID]
FROM [dbo].[Entity] AS e0
JOIN [dbo].[Entity_Type] AS et0 ON et0.[EntityTypeID] = e0.[EntityTypeID]
LEFT JOIN [dbo].[Entity] AS e1 ON e1.[EntityID] = e0.[ParentID]
LEFT JOIN [dbo].[Entity_Type] AS et1 ON et1.[EntityTypeID] = e1.[EntityTypeID]
WHERE et0.[IsExplorable] = 1
AND e0.[Status] IN (:status)
AND ((e0.[Name] LIKE CONCAT('%', [dbo].[EscapeLike]('O''Brien'), '%') ESCAPE '~')
AND (et1.[CustomID] IN ('Client', 'Vendor')))
ORDER BY e0.[RowCreatedDate] DESC, e0.[EntityID]
".Replace(vbCrLf, vbLf), q.CreateSQL().Replace(vbCrLf, vbLf))
        End Using
    End Sub

    <Fact>
    Public Sub ForEachEntityRefusesAFilterTermItCannotTurnIntoSQL()
        Using New CoreSession()
            ' The file term fails while compiling, before any query is built from the select.
            Dim ex = Assert.ThrowsAny(Of RuleException)(
                Sub() Compile("<for-each-entity global=""true""><select><where>
                                 <eq><file get=""name""/><string value=""a""/></eq>
                               </where></select><log text=""x""/></for-each-entity>"))

            Assert.Contains("(file) is not supported in a where filter.", ex.Message)
        End Using
    End Sub

End Class
