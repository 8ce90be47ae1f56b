' Drives interactive mode: it connects to the database, prompting again after every failed
' attempt, then loops over a menu that runs export or list mode through ExportFiles.Interactive
' until exit is confirmed.
Imports Sydatra.Core.CLI
Imports LorroZa.Core

Friend NotInheritable Class Menu

#Region " Public Methods "

	Friend Shared Sub Init(clp As YACLParser)
		Call InitDAL(clp)
		Call ShowMenu(clp)
	End Sub

#End Region

#Region " Database Methods "

	Private Shared Sub InitDAL(clp As YACLParser)
		' Default database name.
		Dim ver = Main.GetVersion()
		Dim dbName = String.Format("PDDB_{0}_{1}_{2}_{3}", ver.Major, ver.Minor, ver.Build, ver.Revision)

		Dim builder = New ConnectionStringBuilder("PDFEX")
		builder.Init(clp, dbName)

		' Loop until you successfully connect.
		Do
			Call builder.Prompt()
			Call builder.LogInfo(Main.Log)
			Dim connectError As Exception = Nothing
			If builder.TryConnect(connectError) Then Exit Do
			Console.WriteLine()
			Main.Log.Error(connectError.Message)
		Loop

		' Reached only after TryConnect succeeded with these settings.
		Call Application.InitCLI(builder.GetConnectionString(Nothing))
	End Sub

#End Region

#Region " Application Methods "

	Private Shared Sub ShowMenu(clp As YACLParser)
		Do
			Console.WriteLine()
			Console.WriteLine("1) Export Files")
			Console.WriteLine("2) List Files")
			Console.WriteLine()
			Console.WriteLine("X) Exit")
			Console.WriteLine()

			Console.Write("Select Option: ")
			Select Case Command.ReadKey(ConsoleKey.D1, ConsoleKey.D2, ConsoleKey.X)
				Case ConsoleKey.D1
					Call ExportFiles.Interactive(clp, False)

				Case ConsoleKey.D2
					Call ExportFiles.Interactive(clp, True)

				Case ConsoleKey.X
					' A declined confirmation just redraws the menu.
					If Command.ConfirmExit() Then Return

				Case Else
					' Do nothing.
			End Select
		Loop
	End Sub

#End Region

End Class
