Imports LorroZa.Models.Views

''' <summary>
''' These tests cover how view models turn into text: a column style into inline CSS, and a view
''' state id back into its view.
''' </summary>
Public Class ViewTests

    <Fact>
    Public Sub AColumnStyleRendersTheSameOnEveryRead()
        Dim style As New GridColumnStyle With {.HorizontalAlignment = GridColumnStyle.HorizontalAlign.Right, .PaddingLeft = 4, .WrapText = False}

        Dim first = style.ToString()

        ' The enum names are written as they are ("Right", "Top"). Vertical alignment is not set
        ' here and comes out as Top.
        Assert.Equal("text-align:Right;vertical-align:Top;padding-left:4px;white-space:nowrap", first)
        ' A second ToString gives the same text, so rendering the style changes none of its state.
        Assert.Equal(first, style.ToString())
    End Sub

    <Fact>
    Public Sub AStateIdWithoutAViewNamesNoView()
        ' "*" is the piece written for a missing view.
        Dim id As New ViewStateId("5.*.*.*.*")

        Assert.Null(id.GetView())
        ' GetId hands back the text it was built from, unchanged.
        Assert.Equal("5.*.*.*.*", id.GetId())
    End Sub

End Class
