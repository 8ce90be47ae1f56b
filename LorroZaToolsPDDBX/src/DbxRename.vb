Imports Sydatra.Data
Imports LorroZa.Core.Objects

''' <summary>
''' Renames the ObjectInfo records listed by the rename entries of Objects.xml, so an upgrade
''' finds the objects under their new names. The objects themselves are renamed by the
''' BeforeUpgrade script, which runs first.
''' </summary>
Friend NotInheritable Class DbxRename

    Private Sub New()
    End Sub

    Friend Shared Sub RenameObjects()
        For Each e In DbxObject.LoadDocument().Root.Elements("rename")
            Dim info As ObjectInfo

            Using New CoreTransaction()
                info = ObjectInfo.Load(e.@from)
            End Using
            ' Renamed already, or never installed.
            If info Is Nothing Then Continue For

            Main.Log.InfoFormat("Renaming {0} {1} to {2} ...", info.Type, info.Name, e.@to)
            Using New CoreTransaction()
                info.Name = e.@to
                info.AddRenameEntry()
                info.Persist()
            End Using
        Next
    End Sub

End Class
