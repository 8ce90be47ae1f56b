Imports Sydatra.Core.CLI

Public Class CommandLineTests

    <Fact>
    Public Sub SwitchesValuesAndArgumentsAreTold()
        ' Switches are accepted after "/", "-" or "--", with values after ":" or "=". Words
        ' without a switch prefix are arguments, and so is "/tmp/files".
        Dim clp As New YACLParser({"/install", "-db:PDDB", "/sv=127.0.0.1", "export", "/tmp/files", "--q"})

        Assert.True(clp("install"))
        ' Names are matched regardless of case: "--q" answers to "Q".
        Assert.True(clp("Q"))
        Assert.False(clp("upgrade"))
        Assert.Equal("PDDB", clp.GetString("db", "other"))
        Assert.Equal("127.0.0.1", clp.GetString("sv", "(local)"))
        ' A switch given without a value yields the default.
        Assert.Equal("(local)", clp.GetString("install", "(local)"))
        Assert.Equal({"export", "/tmp/files"}, clp.Arguments)
    End Sub

    <Fact>
    Public Sub ConnectionStringTakesTheSwitches()
        Dim builder As New ConnectionStringBuilder("PDDBX")
        ' The second parameter becomes the initial catalog; server and user come from the
        ' switches.
        builder.Init(New YACLParser({"/sv:127.0.0.1", "/un:sa", "/pw:secret"}), "PDDB_1")

        Dim cs As New Data.SqlClient.SqlConnectionStringBuilder(builder.GetConnectionString())
        Assert.Equal("127.0.0.1", cs.DataSource)
        Assert.Equal("PDDB_1", cs.InitialCatalog)
        Assert.False(cs.IntegratedSecurity)
        Assert.Equal("sa", cs.UserID)

        ' Given only /un, with no password, the builder uses Windows authentication.
        builder.Init(New YACLParser({"/un:sa"}))
        Assert.True(builder.WindowsAuth)
    End Sub

    ''' <summary>
    ''' The tool registers itself as Default and "export" as a subcommand, then processes the
    ''' command line in its constructor.
    ''' </summary>
    Private NotInheritable Class Tool
        Inherits Command

        Public ReadOnly Export As New Exporter()

        Public Ran As Boolean

        Public Sub New(clp As YACLParser)
            [Default] = Me
            Add("export", Export, False)
            Process(clp)
        End Sub

        Protected Overrides Sub Execute(clp As YACLParser)
            Ran = True
        End Sub

    End Class

    Private NotInheritable Class Exporter
        Inherits Command

        Public Destination As String

        ''' <summary>
        ''' Receives the arguments after the command's name; the first one, if present, becomes
        ''' Destination.
        ''' </summary>
        Protected Overrides Sub Init(clp As YACLParser, args As IEnumerator(Of String))
            If args.MoveNext() Then Destination = args.Current
        End Sub

        Protected Overrides Sub Execute(clp As YACLParser)
        End Sub

    End Class

    <Fact>
    Public Sub CommandIsChosenByItsName()
        ' "export" picks the Exporter and hands it "out"; the tool's own Execute does not run.
        Dim named As New Tool(New YACLParser({"export", "out"}))
        Assert.Equal("out", named.Export.Destination)
        Assert.False(named.Ran)

        ' With no command name, the Default command runs, which here is the tool itself.
        Assert.True(New Tool(New YACLParser({"/q"})).Ran)

        ' An unknown command name throws a CommandException whose message names it.
        Dim ex = Assert.Throws(Of CommandException)(Function() New Tool(New YACLParser({"import"})))
        Assert.Contains("import", ex.Message)
    End Sub

End Class
