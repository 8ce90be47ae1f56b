Imports LorroZa.Core.Notifications
Imports Sydatra.Core.Internals
Imports Sydatra.Core.Security

''' <summary>
''' The mail server's password as the system setting stores it: serialized encrypted, read back clear.
''' </summary>
Public Class SettingsEncryptionTests

    Shared Sub New()
        ' Crypto.Init runs once for the class, before either test serializes settings, and its
        ' callback ignores both arguments.
        Crypto.Init(Nothing, Nothing, Sub(k1, k2)
                                      End Sub)
    End Sub

    <Fact>
    Public Sub PasswordIsStoredEncryptedAndReadBack()
        Dim settings As New MailServerSettings With {.Server = "127.0.0.1", .Password = "s3cret"}

        Dim xml = ContractSerializer.ToXML(Of MailServerSettings)(settings, False)
        ' The Password element stays in the XML, but its text must not be the clear password.
        Assert.DoesNotContain("s3cret", xml)
        Assert.Contains("<Password>", xml)

        Dim loaded = ContractSerializer.FromXML(Of MailServerSettings)(xml)
        Assert.Equal("s3cret", loaded.Password)
        ' Server is also read through IMailSettings, which the settings must implement for the
        ' DirectCast to succeed.
        Assert.Equal("127.0.0.1", DirectCast(loaded, Sydatra.Core.Mail.IMailSettings).Server)
    End Sub

    <Fact>
    Public Sub BlankPasswordClearsTheStoredOne()
        Dim settings As New MailServerSettings With {.Password = "s3cret"}
        ' Whitespace alone is stored as no password, so reading back yields Nothing rather than
        ' the old s3cret or the blanks.
        settings.Password = "  "

        Dim loaded = ContractSerializer.FromXML(Of MailServerSettings)(ContractSerializer.ToXML(Of MailServerSettings)(settings, False))
        Assert.Null(loaded.Password)
    End Sub

End Class
