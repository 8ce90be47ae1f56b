Imports Sydatra.Core.CLI
Imports LorroZa.Tools.PDFEX

''' <summary>
''' The PDFEX tool's command line, through its Dispatcher as Main runs it: the export command and
''' the interactive menu that runs when no command is named.
''' </summary>
Public Class PdfexCommandTests

    Private Shared Function Dispatch(input As String, ParamArray args As String()) As String
        Dim oldIn = Console.In, oldOut = Console.Out
        Dim output As New StringWriter()
        Console.SetIn(New StringReader(input))
        Console.SetOut(output)
        Try
            Dim ex = Assert.Throws(Of CommandException)(Sub()
                                                            Dim dispatcher As New Dispatcher(New YACLParser(args))
                                                        End Sub)
            Return ex.Message & vbLf & output.ToString()
        Finally
            Console.SetIn(oldIn)
            Console.SetOut(oldOut)
        End Try
    End Function

    <Fact>
    Public Sub ExportRefusesAMissingDestination()
        Dim result = Dispatch("", "export", "/flat", "/list")
        Assert.StartsWith("Destination path is required.", result)
    End Sub

    <Fact>
    Public Sub NoCommandStartsTheInteractiveMenuWithTheConnectionPrompts()
        Main.Interactive = False
        ' The input ends before the first answer, which stops the prompts.
        Dim result = Dispatch("", "/db:Other")
        Assert.StartsWith("No more input.", result)
        Assert.Contains("SQL Server Host or <ENTER> to use (local): ", result)
        Assert.True(Main.Interactive)
    End Sub

End Class
