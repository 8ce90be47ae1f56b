' Resolves column references in list-data where clauses against one cached extension table. Each
' column term resets JoinID and JoinColumn to that table's alias and its EntityID, then adds the
' reference and extension joins. It then chooses by column class: booleans become a true test;
' list, entity and user columns go to the base's typed ToColumn overloads; anything else returns
' JoinColumn as the joins left it.
Imports System

Namespace Queries

    Friend NotInheritable Class ListDataFilter
        Inherits ForEachFilter

        Private ReadOnly Extension As Extensions.Extension
        Private ReadOnly LexTable As Extensions.Cache.Table

        Friend Sub New(ByVal query As ForEachQuery, ByVal extension As Extensions.Extension, ByVal lexTable As Extensions.Cache.Table)
            MyBase.New(query)

            Me.Extension = extension
            Me.LexTable = lexTable
        End Sub

        Protected Overrides Function ToColumn(ByVal target As ColumnTerm) As String
            If target.Depth > 0 Then 'Support references in future.
                Throw New RuleException(target.Node, My.Resources.Resources.QUERY_DEPTH_NOT_SUPPORTED)
            End If

            ' Resetting for each column keeps aliases from an earlier column term out of this one,
            ' e.g. table ID 7 gives lex7 and lex7.[EntityID].
            JoinID = String.Format("lex{0}", LexTable.ID)
            JoinColumn = String.Format("{0}.[EntityID]", JoinID)

            If target.RefIDs IsNot Nothing Then
                JoinReferences(target, Extension, LexTable)
            End If

            Dim ec = LoadExtensionColumn(target, target.ID)
            ' Handles join for CurrentExtension

            JoinExtension(target, ec, Extension, LexTable)

            ' The match is made on the column class's simple type name as a string.
            Select Case ec.ColumnClass
                Case GetType(Extensions.BooleanColumn).Name
                    Return String.Format("({0} = 1)", JoinColumn)

                Case GetType(Extensions.MultiSelectListColumn).Name
                    Return ToColumn(target, DirectCast(ec, Extensions.MultiSelectListColumn))

                Case GetType(Extensions.SingleSelectListColumn).Name
                    Return ToColumn(target, DirectCast(ec, Extensions.SingleSelectListColumn))

                Case GetType(Extensions.EntityColumn).Name
                    Return ToColumn(target, DirectCast(ec, Extensions.EntityColumn))

                Case GetType(Extensions.UserColumn).Name
                    Return ToColumn(target, DirectCast(ec, Extensions.UserColumn))

                Case Else
                    Return JoinColumn
            End Select
        End Function
    End Class

End Namespace
