''' <summary>
''' Supplies the fixed set of code editor themes offered by a list editor. PopulateList fills the
''' list handed in by ListEditorBase with ListItem entries, each pairing a display name with an Ace
''' editor theme module path such as "ace/theme/chrome". The base class decides when the list is
''' built and how it is shown.
''' </summary>
Public Class CodeThemesEditor
	Inherits Web.UI.FeatureSets.Editors.ListEditorBase

	''' <summary>
	''' Items are added in the order they should appear. A blank line splits the entries into two
	''' groups, and each group is sorted alphabetically by display name, so a new theme belongs at
	''' its alphabetical spot in the matching group.
	''' </summary>
	Protected Overrides Sub PopulateList(ByVal list As System.Collections.Generic.List(Of UI.FeatureSets.Editors.ListItem))
		' The second argument must match the Ace theme file name exactly. It is not always derived
		' from the display name, as "SQL Server" becomes "sqlserver" and "krTheme" becomes
		' "kr_theme".
		list.Add(New UI.FeatureSets.Editors.ListItem("Chrome", "ace/theme/chrome"))
		list.Add(New UI.FeatureSets.Editors.ListItem("Clouds", "ace/theme/clouds"))
		list.Add(New UI.FeatureSets.Editors.ListItem("Crimson Editor", "ace/theme/crimson_editor"))
		list.Add(New UI.FeatureSets.Editors.ListItem("Dawn", "ace/theme/dawn"))
		list.Add(New UI.FeatureSets.Editors.ListItem("Dreamweaver", "ace/theme/dreamweaver"))
		list.Add(New UI.FeatureSets.Editors.ListItem("Eclipse", "ace/theme/eclipse"))
		list.Add(New UI.FeatureSets.Editors.ListItem("GitHub", "ace/theme/github"))
		list.Add(New UI.FeatureSets.Editors.ListItem("IPlastic", "ace/theme/iplastic"))
		list.Add(New UI.FeatureSets.Editors.ListItem("KatzenMilch", "ace/theme/katzenmilch"))
		list.Add(New UI.FeatureSets.Editors.ListItem("Kuroir", "ace/theme/kuroir"))
		list.Add(New UI.FeatureSets.Editors.ListItem("Solarized Light", "ace/theme/solarized_light"))
		list.Add(New UI.FeatureSets.Editors.ListItem("SQL Server", "ace/theme/sqlserver"))
		list.Add(New UI.FeatureSets.Editors.ListItem("TextMate", "ace/theme/textmate"))
		list.Add(New UI.FeatureSets.Editors.ListItem("Tomorrow", "ace/theme/tomorrow"))
		list.Add(New UI.FeatureSets.Editors.ListItem("Xcode", "ace/theme/xcode"))

		list.Add(New UI.FeatureSets.Editors.ListItem("Ambiance", "ace/theme/ambiance"))
		list.Add(New UI.FeatureSets.Editors.ListItem("Chaos", "ace/theme/chaos"))
		list.Add(New UI.FeatureSets.Editors.ListItem("Clouds Midnight", "ace/theme/clouds_midnight"))
		list.Add(New UI.FeatureSets.Editors.ListItem("Cobalt", "ace/theme/cobalt"))
		list.Add(New UI.FeatureSets.Editors.ListItem("Dracula", "ace/theme/dracula"))
		' The display name and the module path differ completely here ("Green on Black" maps to
		' "gob"), so never rebuild the path from the label.
		list.Add(New UI.FeatureSets.Editors.ListItem("Green on Black", "ace/theme/gob"))
		list.Add(New UI.FeatureSets.Editors.ListItem("Gruvbox", "ace/theme/gruvbox"))
		list.Add(New UI.FeatureSets.Editors.ListItem("Idle Fingers", "ace/theme/idle_fingers"))
		list.Add(New UI.FeatureSets.Editors.ListItem("krTheme", "ace/theme/kr_theme"))
		list.Add(New UI.FeatureSets.Editors.ListItem("Merbivore", "ace/theme/merbivore"))
		list.Add(New UI.FeatureSets.Editors.ListItem("Merbivore Soft", "ace/theme/merbivore_soft"))
		list.Add(New UI.FeatureSets.Editors.ListItem("Mono Industrial", "ace/theme/mono_industrial"))
		list.Add(New UI.FeatureSets.Editors.ListItem("Monokai", "ace/theme/monokai"))
		list.Add(New UI.FeatureSets.Editors.ListItem("Nord Dark", "ace/theme/nord_dark"))
		list.Add(New UI.FeatureSets.Editors.ListItem("Pastel on Dark", "ace/theme/pastel_on_dark"))
		list.Add(New UI.FeatureSets.Editors.ListItem("Solarized Dark", "ace/theme/solarized_dark"))
		list.Add(New UI.FeatureSets.Editors.ListItem("Terminal", "ace/theme/terminal"))
		list.Add(New UI.FeatureSets.Editors.ListItem("Tomorrow Night", "ace/theme/tomorrow_night"))
		list.Add(New UI.FeatureSets.Editors.ListItem("Tomorrow Night Blue", "ace/theme/tomorrow_night_blue"))
		list.Add(New UI.FeatureSets.Editors.ListItem("Tomorrow Night Bright", "ace/theme/tomorrow_night_bright"))
		list.Add(New UI.FeatureSets.Editors.ListItem("Tomorrow Night Eighties", "ace/theme/tomorrow_night_eighties"))
		list.Add(New UI.FeatureSets.Editors.ListItem("Twilight", "ace/theme/twilight"))
		list.Add(New UI.FeatureSets.Editors.ListItem("Vibrant Ink", "ace/theme/vibrant_ink"))
	End Sub
End Class
