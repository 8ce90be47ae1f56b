Imports LorroZa.Core.Queries

''' <summary>
''' The ids under which a user's view states are kept: user.entity.folder.view.flag.
''' </summary>
Public Class ViewStateIDProviderTests

    <Fact>
    Public Sub IdsNameEachPartAndRoundTrip()
        Dim p As New ViewStateIDProvider With {.UserID = 5, .FolderID = 2, .ViewID = 9, .IsEditor = True}
        Assert.Equal("5.*.2.9.editor", p.GetId())

        Dim back As New ViewStateIDProvider(p.GetId())
        Assert.Equal(5, back.UserID)
        Assert.Null(back.EntityID)
        Assert.Equal(2, back.FolderID)
        Assert.Equal(9, back.ViewID)
        Assert.True(back.IsEditor)

        Assert.Equal("5.*.2.9.*", New ViewStateIDProvider With {.UserID = 5, .FolderID = 2, .ViewID = 9}.GetId())
    End Sub

    <Fact>
    Public Sub ParsingIsLenient()
        Dim p As New ViewStateIDProvider("x.7")
        Assert.Null(p.UserID)
        Assert.Equal(7, p.EntityID)
        Assert.Null(p.ViewID)
        Assert.False(p.IsEditor)
    End Sub

End Class
