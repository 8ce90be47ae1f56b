Imports LorroZa.Core.Tags

Namespace Handlers
    ''' <summary>
    ''' Provides the ability to import tags.
    ''' </summary>
    Friend NotInheritable Class TagHandler : Inherits ImportHandler

        ' constructor
        ''' <summary>
        ''' Creates a new instance of the <see cref="TagHandler" /> class.
        ''' </summary>
        ''' <param name="task"></param>
        Friend Sub New(task As ImportTask)
            MyBase.New(task)
        End Sub

        ' methods
        Friend Overrides Sub PreImport(root As XElement)
            ' Any existing tag triggers the warning.
            Const Script As String =
                "SELECT * FROM [dbo].[Tag]"
            PreImportCheck(Script, "Found Tags.")
        End Sub

        Friend Overrides Sub Import(root As XElement)
            Dim tags = root.<tags>.<tag>
            If Not tags.Any() Then Exit Sub

            AddInfo("Importing Tags ...")

            ' All tags share one data session.
            Using New Sydatra.Data.DataSession
                ' execute each and every useful fragment (expects a one-time execution)
                For Each t In tags
                    ImportTag(t)
                Next
            End Using
        End Sub

        Private Sub ImportTag(e As XElement)
            ' resolve
            Dim name = e.@name
            Dim desc = GetString(e.<desc>)
            SetAction("Creating Tag: {0} ...", name)

            ' create
            Dim entity = New Tag(name, desc)
            entity.Persist()
        End Sub

    End Class
End Namespace
