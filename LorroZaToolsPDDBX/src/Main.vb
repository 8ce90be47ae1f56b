Imports Sydatra.Core.CLI
Imports Sydatra.Core.Extensions
Imports Sydatra.Core.Internals
Imports Sydatra.Logging

''' <summary>
''' The start of the tool: parses the command line, configures logging and hands on to DBX, which
''' sets the exit code.
''' </summary>
Friend Module Main

    Public Sub Main()
        Dim clp = New YACLParser()

        ' Set before Configure so the log configuration can read it; defaults to logs\log.txt.
        LogConfigurator.SetProperty("LogFile", clp.GetString("log", "logs\log.txt"))
        LogConfigurator.Configure()

        Console.WriteLine()
        Log.InfoFormat("{0} Database Tool v{1}", GetProductName(), GetVersion())

        If clp("?") OrElse clp("help") Then
            ShowUsage()
            Return
        End If

        DBX.Execute(clp)
    End Sub

#Region " Common Functions "

    Friend Function GetProductName() As String
        Return GetType(Main).Assembly.GetProductName()
    End Function

    ''' <summary>
    ''' The file version of a release build; a development build, which has none, gives its base
    ''' version.
    ''' </summary>
    Friend Function GetVersion() As Version
        Dim ver = GetType(Main).Assembly.GetFileVersion()
        Return If(ver <= New Version("0.0.0.0"), GetBaseVersion(), ver)
    End Function

    Friend Function GetBaseVersion() As Version
        Return GetType(Main).Assembly.GetName().Version
    End Function

    ''' <summary>
    ''' The newest database version this tool can upgrade: any build of its own release.
    ''' </summary>
    Friend Function GetMaxVersion() As Version
        Dim ver = GetVersion()
        Return New Version(ver.Major, ver.Minor, ver.Build + 1, 0)
    End Function

    Friend Function ToVersion(value As String) As Version
        Return Version.Parse(value.Trim())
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
    Friend Const APP_NAME As String = "PDDBX"

#End Region

End Module
