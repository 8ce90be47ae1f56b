Imports LorroZa.Models.Views

Public Class ViewTests

    <Fact>
    Public Sub AColumnStyleRendersTheSameOnEveryRead()
        Dim style As New GridColumnStyle With {.HorizontalAlignment = GridColumnStyle.HorizontalAlign.Right, .PaddingLeft = 4, .WrapText = False}

        Dim first = style.ToString()

        Assert.Equal("text-align:Right;vertical-align:Top;padding-left:4px;white-space:nowrap", first)
        Assert.Equal(first, style.ToString())
    End Sub

End Class
