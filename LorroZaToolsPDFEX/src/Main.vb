' Entry point: sets up logging with the file path from the log option, prints a banner, then
' either shows usage or builds a Dispatcher, whose constructor runs the command. A
' CommandException shows only its message, while other exceptions are also logged to file; both
' set exit code 1. The module holds the shared loggers and the Interactive flag that Dispatcher
' sets.
Imports System.IO
Imports Sydatra.Core.CLI
Imports Sydatra.Core.Internals
Imports Sydatra.Logging
Imports LorroZa.Core

Friend Module Main

	Public Sub Main()
		Dim clp = New YACLParser()

		' The property must be set before Configure so the log file target picks it up.
		LogConfigurator.SetProperty("LogFile", clp.GetString("log", "logs\log.txt"))
		LogConfigurator.Configure()

		Console.WriteLine()
		Log.InfoFormat("{0} File Export Tool v{1}", GetProductName(), GetVersion())

		If clp("?") OrElse clp("help") Then
			ShowUsage()
			Return
		End If

		Try
			Dim dispatcher As New Dispatcher(clp)
		Catch ex As CommandException
			Console.WriteLine()
			LogConsole.ErrorFormat("ERROR: {0}", ex.Message)
			Environment.ExitCode = 1
		Catch ex As Exception
			Console.WriteLine()
			LogConsole.ErrorFormat("ERROR: {0}", ex.Message)
			LogFile.Error("Failed!", ex)
			Environment.ExitCode = 1
		End Try

		' Pauses when asked with p or after an interactive session, even one that failed.
		If clp("p") OrElse Interactive Then Command.Pause(Nothing)
	End Sub

#Region " Common Functions "

	Private Function GetProductName() As String
		Return GetType(Main).Assembly.GetProductName()
	End Function

	Friend Function GetVersion() As Version
		Return Application.GetVersion(GetType(Main))
	End Function

	Private Sub ShowUsage()
		Dim content = ResourceLoader.GetContent(GetType(Main), "Usage.txt")

		Console.WriteLine()
		Console.WriteLine(content.Trim())
	End Sub

#End Region


#Region " Common Fields "

	Friend ReadOnly Log As ILog = LogManager.GetLogger(APP_NAME)
	Friend ReadOnly LogConsole As ILog = LogManager.GetLogger("Console")
	Friend ReadOnly LogFile As ILog = LogManager.GetLogger("LogFile")
	Friend Interactive As Boolean
	Friend Const APP_NAME As String = "PDFEX"

#End Region

End Module
