Imports LorroZa.Core.Canvas
Imports LorroZa.Core.Canvas.Common
Imports Sydatra.Core.Internals

''' <summary>
''' A button's design rules: it needs an action whose plugin exists, and its label takes no markup.
''' </summary>
Public Class CanvasElementTests

    <Fact>
    Public Sub AButtonWithoutAnActionReportsItUnderItsOwnName()
        Dim button As New ButtonElement()

        ' LoadDesign validates the button; with no OnClick ID set, it records exactly one error,
        ' prefixed "On click:".
        button.LoadDesign()

        Assert.True(button.HasErrors)
        Assert.Equal("On click: an action is required.", button.Errors.Single().Message)
        ' With no label set, GetDisplayName gives the class name, the name under which the error
        ' is reported.
        Assert.Equal("ButtonElement", button.GetDisplayName())
    End Sub

    <Fact>
    Public Sub AButtonWhoseActionNamesAnUnknownPluginReportsThePlugin()
        Dim button As New ButtonElement()
        button.OnClick.ID = "open"
        ' An action ID is set here, so the only error left is the unresolvable plugin, which the
        ' message names.
        button.OnClick.PluginID = "nowhere"

        button.LoadDesign()

        Assert.Equal("On click: nowhere plugin not found.", button.Errors.Single().Message)
    End Sub

    <Fact>
    Public Sub AButtonLabelWithMarkupIsNotSaved()
        Dim button As New ButtonElement() With {.Label = "<b>Go</b>"}
        button.OnClick.ID = "open"

        ' SaveDesign returns False and records an error while the label holds markup; once the
        ' label is plain text, it saves.
        Assert.False(button.SaveDesign())
        Assert.True(button.HasErrors)

        button.Label = "Go"
        Assert.True(button.SaveDesign())
    End Sub

    <Fact>
    Public Sub ACanvasKeepsItsButtonsThroughTheDocumentSerializer()
        ' Assemblies are loaded and element types registered first, so the serializer can read the
        ' Element list back as a ButtonElement.
        AssemblyLoader.Init(AppDomain.CurrentDomain.BaseDirectory)
        Element.RegisterKnownTypes()
        Dim button As New ButtonElement() With {.Label = "Go", .Tooltip = "Start"}
        button.OnClick.ID = "open"

        Dim xml = ContractSerializer.ToXML(New List(Of Element) From {button})
        Dim back = DirectCast(ContractSerializer.FromXML(Of List(Of Element))(xml).Single(), ButtonElement)

        Assert.Equal(button.ID, back.ID)
        Assert.Equal("Go", back.Label)
        Assert.Equal("open", back.OnClick.ID)
    End Sub

End Class
