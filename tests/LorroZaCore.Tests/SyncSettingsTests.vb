Imports LorroZa.Core.Security

''' <summary>
''' Directory sync: a group member belongs to the configured domain only when its DN's domain
''' parts are the base DN's.
''' </summary>
Public Class SyncSettingsTests

    <Fact>
    Public Sub MemberIsValidOnlyInTheBaseDomain()
        Dim settings As New SyncSettings With {.BaseDN = "DC=corp,DC=example,DC=com"}

        Assert.True(settings.IsValidMemberDN("CN=Jane Doe,OU=Staff,DC=Corp,DC=example,DC=com"))
        ' An escaped comma belongs to the name and splits nothing.
        Assert.True(settings.IsValidMemberDN("CN=Doe\, Jane,OU=Staff,DC=corp,DC=example,DC=com"))
        Assert.False(settings.IsValidMemberDN("CN=John,OU=Staff,DC=other,DC=example,DC=com"))
        Assert.False(settings.IsValidMemberDN("CN=John,DC=sub,DC=corp,DC=example,DC=com"))
    End Sub

End Class
