' Imports rule scripts from the rules/script elements of an import document into RuleScript
' entities. PreImport hands PreImportCheck a query for scripts that are not built-in or that have
' content. Import then opens a separate DataSession for each script element and passes it to
' ImportScript. ImportScript loads the script by name or creates it, and fills in its headers,
' tags and content. It saves only scripts that are not built-in, then maps the element's GUID id
' to the entity's Id on the task.
Imports LorroZa.Core.Rules

Namespace Handlers
    ''' <summary>
    ''' Provides the ability to import rule scripts.
    ''' </summary>
    Friend NotInheritable Class RulesHandler : Inherits ImportHandler

        ' constructor
        ''' <summary>
        ''' Creates a new instance of the <see cref="RulesHandler" /> class.
        ''' </summary>
        ''' <param name="task"></param>
        Friend Sub New(task As ImportTask)
            MyBase.New(task)
        End Sub

        ' methods
        Friend Overrides Sub PreImport(root As XElement)
            Const Script As String =
                "SELECT * FROM [dbo].[Rule_Script] WHERE [IsBuiltIn] = 0 OR [Content] IS NOT NULL"
            PreImportCheck(Script, "Found Rule Scripts.")
        End Sub

        Friend Overrides Sub Import(root As XElement)
            Dim scripts = root.<rules>.<script>
            If Not scripts.Any() Then Exit Sub

            AddInfo("Importing Rule Scripts ...")

            ' execute each and every useful fragment (expects a one-time execution)
            For Each scp In scripts
                ' Each script gets its own DataSession, unlike the settings, tags and themes
                ' handlers, which wrap the whole loop in one.
                Using New Sydatra.Data.DataSession
                    ImportScript(scp)
                End Using
            Next
        End Sub

        Private Sub ImportScript(e As XElement)
            ' resolve
            Dim name = GetString(e.<name>)
            SetAction("Importing Rule Script: {0} ...", name)
            Dim entity = RuleScript.Load(name)
            ' A name with no stored script yields a new RuleScript under that name.
            If entity Is Nothing Then entity = New RuleScript(name)

            ' headers
            If Not entity.IsBuiltIn Then
                entity.Category = GetString(e.<cat>)
                entity.Description = GetString(e.<desc>)
            End If

            ' tags
            Dim tags = GetString(e.<tags>)

            If Not String.IsNullOrWhiteSpace(tags) Then
                ' Parsed tags are only added, so tags already on a loaded script remain.
                For Each tag In Core.Tags.TagSet.Parse(tags)
                    entity.Tags.Add(tag)
                Next
            End If

            ' content
            Dim blob = GetString(e.<blob>)
            ' An absent blob leaves the content unchanged; a malformed Base64 string makes
            ' Convert.FromBase64String throw a FormatException.
            If blob IsNot Nothing Then entity.SetContent(Convert.FromBase64String(blob))

            ' save
            If Not entity.IsBuiltIn Then entity.Persist()

            ' register
            Dim id = Guid.Parse(e.@id)
            ' The GUID from the element's id attribute is registered even for built-in scripts,
            ' which are not persisted here.
            Task.RegisterID(Of RuleScript)(id, entity.Id)
        End Sub

    End Class
End Namespace
