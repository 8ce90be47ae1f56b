Imports LorroZa.Core.Queries

Namespace Handlers
    ''' <summary>
    ''' Provides the ability to import query templates.
    ''' </summary>
    Friend NotInheritable Class TemplateHandler : Inherits ImportHandler

        ' constructor
        ''' <summary>
        ''' Creates a new instance of the <see cref="TemplateHandler" /> class.
        ''' </summary>
        ''' <param name="task"></param>
        Friend Sub New(task As ImportTask)
            MyBase.New(task)
        End Sub

        ' methods
        Friend Overrides Sub Import(root As XElement)

            Using New Sydatra.Data.DataSession
                ' execute each and every useful fragment (expects a one-time execution)
                For Each t In root.<qts>.<qt>
                    Dim id = Integer.Parse(t.@id)
                    Dim entity = Sydatra.Data.Entities.ElementWithCustomId(Of QueryTemplate, Integer).Load(t.@cid)

                    ' This registration lets later handlers resolve the file's template ids.
                    Task.RegisterID(Of QueryTemplate)(id, entity.Id)
                Next
            End Using

        End Sub

    End Class
End Namespace
