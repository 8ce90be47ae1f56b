' Base for filter definitions holding an id, the join ids a filter needs and its SQL template;
' AddJoinIDs splits a comma list into JoinIDs.
Imports Sydatra.Core.Extensions

Namespace Queries

    Public MustInherit Class FilterFactory

        Public ReadOnly Property Id() As String
        Public ReadOnly Property JoinIDs() As New List(Of String)
        Friend Property FilterSQL() As String

        Protected Sub New()
        End Sub

        Protected Sub New(ByVal filterId As String)
            Me.Id = filterId
        End Sub

        Protected Sub AddJoinIDs(ByVal jids As String)
            For Each jid As String In jids.Splitter(New Char() {","c})
                JoinIDs.Add(jid)
            Next
        End Sub

    End Class

    Friend NotInheritable Class ContextFilterFactoryMap
        Inherits Dictionary(Of String, ContextFilterFactory)

        Friend Sub New()
            ' "Entity" and "entity" name the same factory.
            MyBase.New(StringComparer.OrdinalIgnoreCase)
        End Sub

    End Class

End Namespace
