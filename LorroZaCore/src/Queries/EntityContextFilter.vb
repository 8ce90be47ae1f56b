Imports System.Text
Imports NHibernate

Namespace Queries

    ''' <summary>
    ''' Limits results to an entity's hierarchy. The value must use the key "entityId", so it binds
    ''' to the entityId{index} placeholder.
    ''' </summary>
    Friend MustInherit Class EntityContextFilter : Inherits ContextFilter

        Protected Sub New(ByVal def As ContextFilterFactory,
                          ByVal filterValues As IDictionary(Of String, Object))
            MyBase.New(def, filterValues)
        End Sub

        ''' <summary>
        ''' Aliases d0, d1, ... must be supplied by the configured joins. For example, min 1, max 3
        ''' and index 2 give "(d1.[EntityId] = :entityId2 OR d2.[EntityId] = :entityId2 OR
        ''' d3.[EntityId] = :entityId2)". When maxDepth &lt; minDepth, minDepth is ignored and only
        ''' d0's parent is tested.
        ''' </summary>
        Protected Function GetSQL(ByVal index As Integer, ByVal minDepth As Integer, ByVal maxDepth As Integer) As String

            ' We force a minimum depth filter
            ' We use indexes instead of names to avoid the initial alias

            If maxDepth < minDepth Then
                Return String.Format("d0.[ParentId] = :entityId{0}", index)
            End If

            Dim SQL As New StringBuilder
            SQL.Append("(")
            For i As Integer = minDepth To maxDepth
                If i > minDepth Then SQL.Append(" OR ")
                SQL.AppendFormat("d{0}.[EntityId] = :entityId{1}", i, index)
            Next
            SQL.Append(")")

            Return SQL.ToString()

        End Function

        ''' <summary>
        ''' Created by reflection through the class attribute. Nested type names use "+" there.
        ''' </summary>
        Friend NotInheritable Class DescendantsOnly : Inherits EntityContextFilter

            Friend Sub New(ByVal def As ContextFilterFactory, ByVal filterValues As IDictionary(Of String, Object))
                MyBase.New(def, filterValues)
            End Sub

            Friend Overrides Function ToSQL(ByVal q As Query, ByRef index As Integer) As String
                ' Entity id is the first supplied parameter
                ' minimum Depth is 1 to exclude direct parent
                Return GetSQL(index, 1, q.Palette.MaxDepth)
            End Function

            Friend NotInheritable Class File : Inherits EntityContextFilter

                Friend Sub New(ByVal def As ContextFilterFactory, ByVal filterValues As IDictionary(Of String, Object))
                    MyBase.New(def, filterValues)
                End Sub

                ''' <summary>
                ''' File variants shift the whole depth range one level deeper.
                ''' </summary>
                Friend Overrides Function ToSQL(ByVal q As Query, ByRef index As Integer) As String
                    ' Entity id is the first supplied parameter
                    ' minimum depth is 2 for files
                    Return GetSQL(index, 2, q.Palette.MaxDepth + 1)
                End Function

            End Class

        End Class

        Friend NotInheritable Class EntityAndDescendants : Inherits EntityContextFilter

            Friend Sub New(ByVal def As ContextFilterFactory, ByVal filterValues As IDictionary(Of String, Object))
                MyBase.New(def, filterValues)
            End Sub

            Friend Overrides Function ToSQL(ByVal q As Query, ByRef index As Integer) As String
                ' Entity id is the first supplied parameter
                ' minimum Depth is 0 to include direct parent
                Return GetSQL(index, 0, q.Palette.MaxDepth)
            End Function

            Friend NotInheritable Class File : Inherits EntityContextFilter

                Friend Sub New(ByVal def As ContextFilterFactory, ByVal filterValues As IDictionary(Of String, Object))
                    MyBase.New(def, filterValues)
                End Sub

                Friend Overrides Function ToSQL(ByVal q As Query, ByRef index As Integer) As String
                    ' Entity id is the first supplied parameter
                    ' minimum depth is 1 to include direct parent
                    Return GetSQL(index, 1, q.Palette.MaxDepth + 1)
                End Function

            End Class

        End Class

    End Class

End Namespace
