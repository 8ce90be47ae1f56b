' Registers the export command and processes the parsed arguments; Execute switches to interactive
' mode and opens the menu.
Imports Sydatra.Core.CLI

Friend NotInheritable Class Dispatcher
	Inherits Command

	Friend Sub New(clp As YACLParser)
		MyBase.Default = Me

		Add("export", New ExportFiles(), False)
		Process(clp)
	End Sub

	Protected Overrides Sub Execute(clp As YACLParser)
		Interactive = True
		Menu.Init(clp)
	End Sub

End Class
