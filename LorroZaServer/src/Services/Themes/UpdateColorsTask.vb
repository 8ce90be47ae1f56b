' Runs a background task that applies a block of color assignments, one per line, to a stored
' theme. Run creates the task, starts DoUpdate through RunTask and returns a TaskDTO holding the
' task ID at once. Inside one session and transaction, DoUpdate first collects the color IDs from
' custom, branding, system and theme colors, then parses the text and copies each entry onto the
' theme. Along the way it warns about unknown colors, blank required colors and references to
' unknown IDs, and reports progress through AddSteps and NextStep.
Imports System.Threading
Imports System.Text.RegularExpressions
Imports Sydatra.Core.Extensions
Imports Sydatra.Data
Imports Sydatra.Rules
Imports Sydatra.Server.Services.Tasks
Imports Sydatra.Services.Tasks

Imports LorroZa.Core.Themes
Imports LorroZa.Core.Variables

Namespace Services.Themes

    Friend NotInheritable Class UpdateColorsTask : Inherits ServiceTask

        Private ReadOnly Text As String
        Private ReadOnly ThemeID As Guid
        Private ReadOnly Colors As ThemeColors

        ''' <summary>
        ''' Case-insensitive set of color IDs that a var(--id) reference may name; InitColorIDs
        ''' fills it before UpdateColors reads it through IsValid.
        ''' </summary>
        Private ReadOnly ColorIDs As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        Private Sub New(ByVal themeID As Guid, ByVal text As String)
            Me.Text = text
            Me.ThemeID = themeID
            Me.Colors = ThemeColors.GetThemeColors()
        End Sub

        Friend Shared Function Run(ByVal themeID As Guid, ByVal text As String) As TaskDTO
            Dim task As New UpdateColorsTask(themeID, text)
            task.RunTask(AddressOf task.DoUpdate, Nothing)
            Return New TaskDTO(task.Id)
        End Function

        Private Sub DoUpdate(ByVal state As Object)
            Using New CoreSession
                Using New CoreTransaction
                    AddSteps(2)
                    InitColorIDs()
                    NextStep(1)
                    UpdateColors()
                    NextStep(1)
                End Using
            End Using
        End Sub

        Private Sub InitColorIDs()
            ' Custom colors are read under ThemeColors.Lock; the other collections are enumerated
            ' without it.
            SyncLock ThemeColors.Lock
                For Each cc As ThemeColor In ThemeColors.GetCustomColors().Values
                    ColorIDs.Add(cc.ID)
                Next
            End SyncLock
            For Each cc As ThemeColor In ThemeColors.GetBrandingColors().Values
                ColorIDs.Add(cc.ID)
            Next
            For Each cc As ThemeColor In ThemeColors.GetSystemColors().Values
                ColorIDs.Add(cc.ID)
            Next
            For Each cc As ThemeColor In Colors.Values
                ColorIDs.Add(cc.ID)
            Next
        End Sub

        Private Sub UpdateColors()
            Dim thm As Theme = Theme.Load(Me.ThemeID)
            If thm Is Nothing Then FailTask("Theme not found.")
            ' The text is split on CRLF, CR or LF, so line endings from any platform give the same
            ' entries.
            Dim vals As ThemeColorValues = ThemeColorValues.Parse(Text.Splitter(New String() {vbCrLf, vbCr, vbLf}))
            ' One step per parsed entry plus one for the closing NextStep after the loop.
            AddSteps(vals.Count + 1)
            SetInfo("Updating colors ...")
            For Each kv As KeyValuePair(Of String, String) In vals
                NextStep(1)
                Dim id As String = kv.Key
                Dim ref As String = kv.Value
                Dim tc As ThemeColor = Nothing
                If Not Colors.TryGetValue(id, tc) Then
                    AddWarn("Invalid color: {0}", id)
                Else
                    ' A blank value on an optional color is still assigned below, clearing it; on
                    ' a required color the entry is skipped with a warning.
                    If String.IsNullOrWhiteSpace(ref) Then
                        If tc.IsRequired Then
                            AddWarn("Color is required: {0}", tc.ID)
                            Continue For
                        End If
                    Else
                        ' An unresolved reference only raises a warning; the value is still
                        ' assigned below.
                        If Not IsValid(ref) Then AddWarn("Invalid reference: {0}", ref)
                    End If
                    thm.Colors(id) = ref
                End If
            Next
            NextStep(1)
        End Sub

        Private Function IsValid(ByVal value As String) As Boolean
            ' Only the first var(--id) match decides: its ID is looked up in ColorIDs, so
            ' "var(--brand-1) var(--x)" is valid when brand-1 is known. A value with no such
            ' reference, such as a plain color literal, counts as valid.
            Dim matches As MatchCollection = Rex.Matches(value)
            For Each m As Match In matches
                If m.Groups.Count > 1 Then
                    Dim cid As String = m.Groups(1).Value
                    Return ColorIDs.Contains(cid)
                End If
            Next
            Return True
        End Function

        Private ReadOnly Rex As New Regex("var\(--([a-z0-9\-]+)\)")

    End Class

End Namespace
