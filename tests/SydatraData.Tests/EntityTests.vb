Imports Sydatra.Core.Mail
Imports Sydatra.Data.Entities

Public Class EntityTests

    ''' <summary>
    ''' A test entity whose Required field backs IsCustomIdRequired, so one class covers both the
    ''' optional and the required id.
    ''' </summary>
    Private NotInheritable Class Form
        Inherits ElementWithCustomId(Of Form, Integer?)

        Public Required As Boolean

        Public Overrides ReadOnly Property IsCustomIdRequired As Boolean
            Get
                Return Required
            End Get
        End Property

        ''' <summary>
        ''' Sets the property directly, without SetCustomId's checks, to give the entity a starting
        ''' id.
        ''' </summary>
        Public Sub Loaded(customId As String)
            Me.CustomId = customId
        End Sub
    End Class

    <Fact>
    Public Sub ABlankCustomIdClearsAnOptionalIdAndIsRefusedWhenRequired()
        Dim optionalId As New Form()
        optionalId.Loaded("F1")
        ' A whitespace-only id on an optional entity returns True and clears the id to Nothing.
        Assert.True(optionalId.SetCustomId("   "))
        Assert.Null(optionalId.CustomId)

        Dim required As New Form With {.Required = True}
        ' With safe:=True a refused id returns False. Without it, a Nothing id on a required
        ' entity throws ArgumentException.
        Assert.False(required.SetCustomId(" ", safe:=True))
        Assert.Throws(Of ArgumentException)(Function() required.SetCustomId(Nothing))
    End Sub

    <Fact>
    Public Sub ChangingOnlyTheCaseOfTheCustomIdNeedsNoUniquenessLookup()
        ' No session is bound, so a lookup would throw.
        Dim form As New Form()
        form.Loaded("ab1")

        ' " AB1 " is trimmed to "AB1" and stored with the new case. It differs from "ab1" only by
        ' case, so no lookup is made.
        Assert.True(form.SetCustomId(" AB1 "))
        Assert.Equal("AB1", form.CustomId)
    End Sub

    <Fact>
    Public Sub MailAddressListsAreSplitTrimmedAndDeduplicated()
        Assert.Equal({"a@x.org", "b@x.org"}, MailClient.ToAddressList("a@x.org; A@x.org,, b@x.org ;"))
        Assert.Empty(MailClient.ToAddressList(" "))
        ' An address with a display name is not accepted; only the bare address form is.
        Assert.False(MailClient.IsValidAddress("Bob <b@x.org>"))
    End Sub

End Class
