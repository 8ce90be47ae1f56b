Imports LorroZa.Core.Variables
Imports LorroZa.Services.Variables

Namespace Handlers
    ''' <summary>
    ''' Provides the ability to import system variables.
    ''' </summary>
    Friend NotInheritable Class VariableHandler : Inherits ImportHandler

        ' constructor
        ''' <summary>
        ''' Creates a new instance of the <see cref="VariableHandler" /> class.
        ''' </summary>
        ''' <param name="task"></param>
        Friend Sub New(task As ImportTask)
            MyBase.New(task)
        End Sub

        ' methods
        Friend Overrides Sub PreImport(root As XElement)
            ' Any existing variable triggers the warning.
            Const Script As String =
                "SELECT * FROM [dbo].[Variable]"
            PreImportCheck(Script, "Found System Variables.")
        End Sub

        Friend Overrides Sub Import(root As XElement)
            Dim list = root.<variables>.<var>
            If Not list.Any() Then Exit Sub

            AddInfo("Importing System Variables ...")

            ' All variables share one data session.
            Using New Sydatra.Data.DataSession
                ' execute each and every useful fragment (expects a one-time execution)
                For Each s In list
                    ImportVariable(s)
                Next
            End Using
        End Sub

        Private Sub ImportVariable(e As XElement)
            ' resolve
            Dim name = e.@name
            ' Value throws when the type attribute is missing or does not parse.
            Dim type = CType(ParseInteger(e.@type).Value, VariableType)
            SetAction("Creating System Variable: {0} ...", name)

            ' value
            Dim value = GetString(e.<value>)
            ' A new variable is always created, with no lookup by name.
            Dim entity = New SystemVariable(name, type, value)
            entity.Description = GetString(e.<desc>)
            entity.Persist()

            ' register
            Dim id = e.@id
            ' Variable ids are Guids, unlike the integer ids used for selection lists. Guid.Parse
            ' throws on a missing or malformed id, and that happens after the variable is already
            ' persisted.
            Task.RegisterID(Of SystemVariable)(Guid.Parse(id), entity.Id)
        End Sub

    End Class
End Namespace
