''' <summary>
''' A column that holds data and a tag that an entity carries are deleted only once the administrator confirms: the
''' first delete answers the confirmation that the client asks for, the repeated one deletes.
''' </summary>
Partial Public Class WebAppTests

    ''' <summary>
    ''' Prefix joined to the arbiter and feature class names in the posted JSON.
    ''' </summary>
    Private Const Extensions As String = "LorroZa.Web.Manage.Modules.Extensions."

    ''' <summary>An extension saved in the extension editor, named and stored as the table: its ID.</summary>
    Private Function NewExtension(table As String) As String
        ' This answer gives the new extension's Id with a lowercase d, which the pattern must
        ' match.
        Return Match(PostJson("/Hub/Target/Save", Context("{""Type"":""" & Extensions & "ExtensionArbiter""}",
                                                          "{""Binding"":""" & Extensions & "ExtensionGeneralFeature"",""Name"":""" & table & """,""DatabaseName"":""" & table & """}")).Body,
                     """Target"":{""Id"":(\d+),")
    End Function

    <Fact>
    Public Sub AColumnHoldingDataIsDeletedOnceConfirmed()
        ' A random suffix keeps each run's table name apart.
        Dim table = "Notes" & Guid.NewGuid().ToString("N").Substring(0, 8)
        Dim extID = NewExtension(table)
        Dim column = PostJson("/Hub/Target/Save", Context("{""Type"":""" & Extensions & "ColumnArbiter"",""Properties"":{""extensionId"":" & extID & "}}",
                                                          "{""Binding"":""" & Extensions & "ColumnGeneralFeature"",""ColumnTypeId"":""string"",""Name"":""Memo"",""DatabaseName"":""Memo""}"))
        ' The column's answer spells ID in capitals, unlike the extension's Id.
        Dim colID = Match(column.Body, """Target"":{""ID"":(\d+),")
        ' Adds an entity and a row in the extension's table with text in Memo, so the column holds
        ' data. The table name is joined into the statement, and only the value is a parameter.
        Sql("INSERT INTO [dbo].[Entity] ([EntityTypeID], [Name], [Status]) VALUES (1, @value, 1); " &
            "INSERT INTO [ext].[" & table & "] ([EntityID], [RowCreatedBy], [RowCreatedDate], [Memo]) SELECT MAX([EntityID]), 'admin', GETDATE(), @value FROM [dbo].[Entity];", table)

        Dim delete = Form("X-HTTP-Method-Override", "DELETE", "ids[0]", colID)
        Dim asked = App.Request("/Manage/DataModel/DeleteExtensionColumn", delete, App.SignIn()).Body
        ' The first delete answers with a confirmation number, which may be negative, and the
        ' column's name. The count that follows shows the column still there.
        Dim confirmation = Match(asked, "^{""confirmation"":(-?\d+),""names"":\[""Memo""\],""requiresConfirmation"":true}$")
        Assert.Equal(1, CInt(Sql("SELECT COUNT(*) FROM [dbo].[Extension_Column] WHERE [ColumnID] = @value;", colID)))

        ' Repeating the delete with that number appended is what removes the column.
        Assert.Equal(HttpStatusCode.OK, App.Request("/Manage/DataModel/DeleteExtensionColumn", delete & "&confirmation=" & confirmation, App.SignIn()).StatusCode)
        Assert.Equal(0, CInt(Sql("SELECT COUNT(*) FROM [dbo].[Extension_Column] WHERE [ColumnID] = @value;", colID)))
    End Sub

    <Fact>
    Public Sub ATagThatAnEntityCarriesIsDeletedOnceConfirmed()
        Const Tags = "LorroZa.Web.Manage.Modules.Tags."
        Dim name = "tag" & Guid.NewGuid().ToString("N").Substring(0, 8)
        Dim id = Match(SaveTarget(Tags & "TagArbiter", Tags & "TagGeneralFeature", "Name", name), """Target"":{""ID"":""([^""]+)""")
        ' Tags are stored between pipes, and the final check matches the name with LIKE.
        Sql("INSERT INTO [dbo].[Entity] ([EntityTypeID], [Name], [Status], [Tags]) VALUES (1, 'Tagged', 1, @value);", "|" & name & "|")

        Dim delete = Form("X-HTTP-Method-Override", "DELETE", "ids[0]", id)
        ' Tags confirm by a confirmed=true flag rather than by a number, and the confirmed delete
        ' runs as a task.
        Assert.Equal("{""requiresConfirmation"":true}", App.Request("/Manage/Tags/Delete", delete, App.SignIn()).Body)
        Dim started = App.Request("/Manage/Tags/Delete", delete & "&confirmed=true", App.SignIn())
        Dim task = Match(started.Body, """TaskID"":""([^""]+)""")
        ' Polls the task's status until it reports complete, for at most 15 seconds.
        Assert.True(Threading.SpinWait.SpinUntil(Function() App.Request("/Shared/Task/Status?id=" & task, Nothing, App.SignIn()).Body.Contains("""Complete"":true"), 15000))
        Assert.DoesNotContain(name, Rows("/Manage/Tags/Index"))
        Assert.Equal(0, CInt(Sql("SELECT COUNT(*) FROM [dbo].[Entity] WHERE [Tags] LIKE '%' + @value + '%';", name)))
    End Sub

End Class
