Imports LorroZa.Core.Themes

Namespace Handlers
    ''' <summary>
    ''' Provides the ability to import themes.
    ''' </summary>
    Friend NotInheritable Class ThemeHandler : Inherits ImportHandler

        ' constructor
        ''' <summary>
        ''' Creates a new instance of the <see cref="ThemeHandler" /> class.
        ''' </summary>
        ''' <param name="task"></param>
        Friend Sub New(task As ImportTask)
            MyBase.New(task)
        End Sub

        ' methods
        Friend Overrides Sub PreImport(root As XElement)
            ' Only non-built-in themes count as existing data.
            Const Script As String =
                "SELECT * FROM [dbo].[Theme] WHERE [IsBuiltIn] = 0"
            PreImportCheck(Script, "Found Themes.")
        End Sub

        Friend Overrides Sub Import(root As XElement)
            Dim list = root.<themes>.<theme>
            If Not list.Any() Then Exit Sub

            AddInfo("Importing Themes ...")

            ' All themes share one data session.
            Using New Sydatra.Data.DataSession
                ' execute each and every useful fragment (expects a one-time execution)
                For Each t In list
                    ImportTheme(t)
                Next
            End Using
        End Sub

        Private Sub ImportTheme(e As XElement)
            ' resolve if existing
            Dim theme As Theme = Nothing
            ' This id is a custom id string and is never parsed as a number.
            Dim id = e.@id

            ' Lookup order is by custom id first, then by name, then a new theme is created. A
            ' match by either one updates that theme in place.
            If Not String.IsNullOrWhiteSpace(id) Then
                theme = Theme.LoadByCustomID(id)
            End If

            If theme Is Nothing Then
                Dim name = GetString(e.<name>)
                theme = Theme.Load(name)
                ' CStr(Nothing) passes a String-typed Nothing, which selects the constructor
                ' overload that takes a string.
                If theme Is Nothing Then theme = New Theme(name, CStr(Nothing))
            End If

            ' import
            Dim def = ParseBoolean(e.@<default>, False)
            ' The enabled flag comes from the enabled attribute and defaults to True when absent.
            Dim enabled = ParseBoolean(e.@enabled, True)
            SetAction("Importing Theme: {0} ...", theme.Name)

            ' config
            theme.Description = GetString(e.<desc>)
            theme.EditorTheme = GetString(e.<editor>)
            theme.IsDark = ParseBoolean(e.@dark, False)
            theme.IsExtended = ParseBoolean(e.@extended, False)
            theme.SetColors(GetColors(e.<colors>))
            theme.SetState(def, enabled)

            ' save
            theme.Persist()
        End Sub

        Private Shared Function GetColors(src As IEnumerable(Of XElement)) As ThemeColorValues
            ' The colors are parsed from the text of the colors element.
            Return ThemeColorValues.Parse(GetString(src))
        End Function

    End Class
End Namespace
