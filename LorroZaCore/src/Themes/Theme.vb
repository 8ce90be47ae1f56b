Imports Sydatra.Core.Extensions
Imports Sydatra.Data
Imports Sydatra.Data.Entities
Imports Sydatra.Logging
Imports LorroZa.Services

Namespace Themes

    Public Class Theme : Inherits ElementBase(Of Theme, Guid)

        Private _colors As ThemeColorValues


        ''' <summary>
        ''' Gets or sets the editor theme
        ''' </summary>
        ''' 
        Public Overridable Property EditorTheme As String


        ''' <summary>
        ''' Gets or sets a value indicating if the theme is built into the software
        ''' </summary>
        ''' 
        Public Overridable Property IsBuiltIn As Boolean


        ''' <summary>
        ''' Gets or sets a value indicating if the theme is the default
        ''' </summary>
        ''' 
        Public Overridable Property IsDefault As Boolean


        ''' <summary>
        ''' Gets or sets a value indicating if the theme is enabled
        ''' </summary>
        ''' 
        Public Overridable Property IsEnabled As Boolean


        ''' <summary>
        ''' Gets or sets a value indicating if the theme is dark based
        ''' </summary>
        ''' 
        Public Overridable Property IsDark As Boolean


        ''' <summary>
        ''' Gets or sets a value indicating if the theme is an extended base version.
        ''' </summary>
        ''' 
        Public Overridable Property IsExtended As Boolean


        ''' <summary>
        ''' Gets or sets the colors 
        ''' </summary>
        ''' 
        Public Overridable Property Colors As ThemeColorValues
            Get
                ' Creating the set on demand means Colors never returns Nothing, even if
                ' ColorValues was never assigned.
                If _colors Is Nothing Then
                    _colors = New ThemeColorValues()
                End If
                Return _colors
            End Get
            Protected Set(value As ThemeColorValues)
                ' This replaces the instance, so a reference held to the previous set stops
                ' tracking the theme.
                _colors = value
            End Set
        End Property


        ''' <summary>
        ''' This is the text form of Colors. The getter always reformats the current dictionary. The
        ''' setter replaces the dictionary, and null or blank text gives an empty set.
        ''' </summary>
        Protected Overridable Property ColorValues As String
            Get
                Return ThemeColorValues.Format(Me.Colors)
            End Get
            Set(value As String)
                Me.Colors = ThemeColorValues.Parse(value)
            End Set
        End Property


        Protected Overridable Property BackupValues As String


        Protected Overridable Property CustomID As String


        ''' <summary>
        ''' Initialises a new instance of <see cref="Theme"/>, never to be used.
        ''' </summary>
        ''' 
        Protected Sub New()
            ' Do nothing
        End Sub


        ''' <summary>
        ''' Initialises a new instance of <see cref="Theme"/> with a name and 
        ''' optional description.
        ''' </summary>
        ''' <param name="name">The name of the theme, maxlength 250</param>
        ''' <param name="desc">The optional description, maxlength = 2000</param>
        ''' 
        Public Sub New(name As String, Optional desc As String = Nothing)
            MyBase.New(name, desc)
        End Sub


        ''' <summary>
        ''' Backs up the current color values
        ''' </summary>
        ''' 
        Public Overridable Sub BackupColors()
            ' The backup is a text snapshot, so later edits to Colors do not change it.
            Me.BackupValues = Me.ColorValues
        End Sub


        ''' <summary>
        ''' Restores the color values from the backup
        ''' </summary>
        ''' 
        Public Overridable Sub RestoreColors()
            ' With no backup, Parse yields an empty set, so all colors are cleared.
            Me.ColorValues = Me.BackupValues
        End Sub


        ''' <summary>
        ''' Copies and backs-up a source collection of color values
        ''' </summary>
        ''' <param name="values">The values to assign</param>
        ''' 
        Public Overridable Sub SetColors(values As ThemeColorValues)
            ' Copy clears first, so only the given values remain. Backing up afterwards makes
            ' RestoreColors return to exactly this set.
            Me.Colors.Copy(src:=values)
            Me.BackupColors()
        End Sub


        ''' <summary>
        ''' Sets the state of the theme
        ''' </summary>
        ''' <param name="asDefault">True if the default, or false otherwise</param>
        ''' <param name="asEnabled">True if enabled, or false otherwise</param>
        ''' 
        Public Overridable Sub SetState(asDefault As Boolean, asEnabled As Boolean)
            ' Logic:
            '   If 'asDefault' = true, then:
            '       - ensure the current default is not set
            '       - ensure the new default is set
            '       - ensure the theme itself is enabled (overriding asEnabled)
            '   Else, if the theme is not the current default:
            '       - assign the requested state
            '
            If asDefault Then
                ' The lookup is skipped when this theme is already the default. LoadDefault can
                ' fall back to a non-default theme, and clearing its flag then changes nothing.
                If Not IsDefault Then
                    Dim oldDefault As Theme = LoadDefault()
                    If oldDefault IsNot Nothing Then
                        oldDefault.IsDefault = False
                    End If
                End If
                Me.IsDefault = True
                Me.IsEnabled = True

            ElseIf Not IsDefault Then
                ' asDefault is always False in this branch.
                Me.IsDefault = asDefault
                Me.IsEnabled = asEnabled
            End If
        End Sub


        ''' <summary>
        ''' Duplicates an existing theme with a new name, returning an instance
        ''' of <see cref="Theme"/>, which is persisted.
        ''' </summary>
        ''' <param name="src">The source theme</param>
        ''' <param name="name">The name of the theme</param>
        ''' <returns>An instance of the new <see cref="Theme"/>object, or throws an exception on error</returns>
        ''' 
        Public Shared Function Copy(src As Theme, name As String) As Theme
            ' IsDefault, IsBuiltIn and CustomID are not copied, so the copy is never the default
            ' or built-in. The name is not checked here; Exists does that.
            Dim result As New Theme(name, src.Description) With {
                .EditorTheme = src.EditorTheme,
                .IsEnabled = src.IsEnabled,
                .IsDark = src.IsDark,
                .IsExtended = src.IsExtended
            }
            ' SetColors copies the entries into the new theme's own set and sets its backup, so
            ' edits to either theme do not affect the other.
            result.SetColors(src.Colors)
            result.Persist()
            Return result
        End Function


        ''' <summary>
        ''' Determines if a theme name already exists in the database.
        ''' </summary>
        ''' <param name="name">The name of the theme</param>
        ''' 
        Public Shared Function Exists(name As String) As Boolean
            Return GetQuery("Theme.Exists") _
                .SetString("name", name) _
                .Exists()
        End Function


        ''' <summary>
        ''' Lists all <see cref="Theme"/>
        ''' </summary>
        ''' <returns>The collection of <see cref="Theme"/></returns>
        ''' 
        Public Shared Function List() As IEnumerable(Of Theme)
            Return GetQuery("Theme.List").List(Of Theme)()
        End Function


        ''' <summary>
        ''' Lists all enabled themes
        ''' </summary>
        ''' 
        Public Shared Function ListEnabled() As IEnumerable(Of Theme)
            Return GetQuery("Theme.ListEnabled").List(Of Theme)()
        End Function


        ''' <summary>
        ''' Loads a theme
        ''' </summary>
        ''' <param name="name">The theme name</param>
        ''' <returns>The <see cref="Theme"/> instance of found, or Nothing</returns>
        ''' 
        Public Overloads Shared Function Load(name As String) As Theme
            Return GetQuery("Theme.Load") _
                .SetString("name", name) _
                .First(Of Theme)()
        End Function


        ''' <summary>
        ''' Loads a theme
        ''' </summary>
        ''' <param name="customID">The theme custom ID</param>
        ''' <returns>The <see cref="Theme"/> instance of found, or Nothing</returns>
        ''' 
        Public Shared Function LoadByCustomID(customID As String) As Theme
            Return CustomX.Load(Of Theme)(customID)
        End Function


        ''' <summary>
        ''' Loads the default theme if specified, or the first default theme,
        ''' then first enabled, or first.
        ''' </summary>
        ''' 
        Public Shared Function LoadDefault() As Theme
            ' The fallback order is the flagged default, then the first enabled theme, then the
            ' first theme. Nothing is returned only when no theme is found by any of the three.
            Dim found As Theme = GetQuery("Theme.LoadDefault").Result(Of Theme)()
            If found Is Nothing Then
                found = ListEnabled().FirstOrDefault()
                If found Is Nothing Then
                    found = List().FirstOrDefault()
                End If
            End If
            Return found
        End Function


        ' Upgrades the theme's colors.
        Public Shared Sub UpgradeTheme(theme As Theme, newDSV As String, oldDSV As String)
            ' Null or blank text parses to an empty set, so every lookup in it yields Nothing.
            Dim newColors As ThemeColorValues = ThemeColorValues.Parse(newDSV)
            Dim oldColors As ThemeColorValues = ThemeColorValues.Parse(oldDSV)
            Dim appColors As ThemeColors = ThemeColors.GetThemeColors()
            Dim sets As New ThemeColorValues()
            ' Only IDs known to the application's color definitions are examined. Any other ID in
            ' the theme is not added to sets.
            For Each item In appColors.Values
                Dim vFact As String = Nothing
                Dim vLast As String = Nothing
                newColors.TryGetValue(item.ID, vFact)
                oldColors.TryGetValue(item.ID, vLast)
                Dim vCurr As String = Nothing
                ' An ID the theme lacks gets the newly shipped value, which is Nothing if newDSV
                ' does not contain it.
                If Not theme.Colors.TryGetValue(item.ID, vCurr) Then
                    sets(item.ID) = vFact
                ElseIf Not String.Equals(vFact, vLast, StringComparison.OrdinalIgnoreCase) Then
                    ' The theme still holds the previously shipped value, so it follows the new
                    ' default. The comparison ignores case, so "#abc" matches "#ABC".
                    If String.Equals(vCurr, vLast, StringComparison.OrdinalIgnoreCase) Then
                        sets(item.ID) = vFact
                    Else
                        sets(item.ID) = vCurr
                    End If
                Else
                    sets(item.ID) = vCurr
                End If
            Next
            ' SetColors replaces the whole color set with sets and overwrites the backup with it.
            theme.SetColors(values:=sets)
        End Sub

    End Class

End Namespace
