' Imports search groups and their column items from the search/group elements of an import
' document. PreImport hands PreImportCheck a query over every search group row. Import opens a
' DataSession for each group and calls ImportGroup. ImportGroup always creates a new SearchGroup,
' sets its target from the dt or et attribute and persists it. ImportItems then creates and
' persists one SearchGroupItem link per item element. Numeric file ids for document types, entity
' types and extension columns are translated through Task.ResolveID before being stored.
Imports LorroZa.Core
Imports LorroZa.Core.Extensions

Namespace Handlers
    ''' <summary>
    ''' Provides the ability to import search groups.
    ''' </summary>
    Friend NotInheritable Class SearchGroupHandler : Inherits ImportHandler

        ' constructor
        ''' <summary>
        ''' Creates a new instance of the <see cref="SearchGroupHandler" /> class.
        ''' </summary>
        ''' <param name="task"></param>
        Friend Sub New(task As ImportTask)
            MyBase.New(task)
        End Sub

        ' methods
        Friend Overrides Sub PreImport(root As XElement)
            Const Script As String =
                "SELECT * FROM [dbo].[Search_Group]"
            PreImportCheck(Script, "Found Search Groups.")
        End Sub

        Friend Overrides Sub Import(root As XElement)
            Dim groups = root.<search>.<group>
            If Not groups.Any() Then Exit Sub

            AddInfo("Importing Search Groups ...")

            ' execute each and every useful fragment (expects a one-time execution)
            For Each grp In groups
                Using New Sydatra.Data.DataSession
                    ImportGroup(grp)
                End Using
            Next
        End Sub

        Private Sub ImportGroup(e As XElement)
            ' resolve
            Dim entity = New SearchGroup
            ' Groups are never looked up, so importing the same group twice creates two rows.
            entity.Name = GetString(e.<name>)
            SetAction("Creating Search Group: {0} ...", entity.Name)

            ' target
            If e.@dt IsNot Nothing Then
                ' When dt is present it wins and et is ignored; with neither attribute no target
                ' is set, and a non-numeric value makes Integer.Parse throw.
                Dim id = Integer.Parse(e.@dt)
                entity.DocTypeID = Task.ResolveID(Of Core.Files.DocumentType)(id)
            ElseIf e.@et IsNot Nothing Then
                Dim id = Integer.Parse(e.@et)
                entity.EntTypeID = Task.ResolveID(Of Core.EntityType)(id)
            End If

            ' save
            entity.Persist()

            ' columns
            ImportItems(entity, e)
        End Sub

        ''' <summary>
        ''' Called only after the group is persisted, so grp.Id is available for each link.
        ''' </summary>
        Private Sub ImportItems(grp As SearchGroup, parent As XElement)

            For Each e In parent.<item>
                ' resolve id
                Dim id = Integer.Parse(e.@col)

                ' create link
                Dim entity = New SearchGroupItem(grp.Id, Task.ResolveID(Of ExtensionColumn)(id))
                ' Each link is persisted on its own, inside the session opened for its group.
                entity.Persist()
            Next

        End Sub

    End Class
End Namespace
