''' <summary>
''' Rewrites rule scripts (XML) to the current keywords: renamed elements, renamed sub-elements of an
''' element, renamed attributes, and attributes added where they are missing.
''' </summary>
Friend NotInheritable Class RulesUpdater

    Private ReadOnly Renames As New Dictionary(Of String, String)
    Private ReadOnly LocalRenames As New List(Of Tuple(Of String, String, String))
    Private ReadOnly AttributeRenames As New List(Of Tuple(Of String, String, String))
    Private ReadOnly MissingAttributes As New List(Of Tuple(Of String, String, String))

    ''' <summary>Renames every element called oldName.</summary>
    Friend Sub Rename(oldName As String, newName As String)
        Renames(oldName) = newName
    End Sub

    ''' <summary>Renames the child elements called oldName of every element called parent.</summary>
    Friend Sub RenameLocal(parent As String, oldName As String, newName As String)
        LocalRenames.Add(Tuple.Create(parent, oldName, newName))
    End Sub

    ''' <summary>Renames the attribute oldName of every element called element.</summary>
    Friend Sub RenameAttribute(element As String, oldName As String, newName As String)
        AttributeRenames.Add(Tuple.Create(element, oldName, newName))
    End Sub

    ''' <summary>Gives every element called element the attribute, with the value, where it has none.</summary>
    Friend Sub AddMissingAttribute(element As String, name As String, value As String)
        MissingAttributes.Add(Tuple.Create(element, name, value))
    End Sub

    ''' <summary>Applies the rules to the script and returns it.</summary>
    Friend Function Update(content As String) As String
        Dim doc = XDocument.Parse(content, LoadOptions.PreserveWhitespace)

        ' Local renames and attributes are matched on the names the script holds before the renames.
        For Each el In doc.Descendants().ToList()
            Dim name = el.Name.LocalName
            For Each r In LocalRenames.Where(Function(x) x.Item1 = name)
                For Each child In el.Elements(r.Item2).ToList()
                    child.Name = r.Item3
                Next
            Next
            For Each r In AttributeRenames.Where(Function(x) x.Item1 = name)
                Dim attr = el.Attribute(r.Item2)
                If attr IsNot Nothing AndAlso el.Attribute(r.Item3) Is Nothing Then
                    attr.Remove()
                    el.SetAttributeValue(r.Item3, attr.Value)
                End If
            Next
            For Each r In MissingAttributes.Where(Function(x) x.Item1 = name)
                If el.Attribute(r.Item2) Is Nothing Then el.SetAttributeValue(r.Item2, r.Item3)
            Next
            Dim newName As String = Nothing
            If Renames.TryGetValue(name, newName) Then el.Name = newName
        Next

        Return doc.ToString(SaveOptions.DisableFormatting)
    End Function

End Class
