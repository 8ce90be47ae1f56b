' A rule term that produces a license key by passing a client ID and an instance ID to
' ElixirLicenseKey.Encode. Each ID comes from an optional term on the node or, when that term is
' absent, from ElixirData. The two sources fail differently: a blank stored value makes the term
' yield Nothing, while a blank term value raises a RuleException.
Imports Sydatra.Rules
Imports Sydatra.Rules.Internals
Imports LorroZa.Core.Elixir

Namespace Library
Friend NotInheritable Class GetLicenseKey
    Inherits StringTerm

    '    ========================================================================
    '       Model: get-license-key ({client-id}) ({instance-id})
    '
    '   Published: v6.1.53
    ' Last Update: v6.1.53
    ' ========================================================================

#Region "Private Members"

    Private ReadOnly ClientTerm As Term
    Private ReadOnly InstanceTerm As Term

#End Region

#Region "Constructor"

    Private Sub New(node As TreeNode)
        MyBase.New(node)

        ClientTerm = node.GetTerm("client-id")
        InstanceTerm = node.GetTerm("instance-id")
    End Sub

#End Region

#Region "Term Overrides"

    Protected Overrides Function GetStringValue(ctx As Context) As String
        Dim client As String

        ' Without a client-id term the stored client ID is used, and if it is blank the whole term
        ' yields Nothing instead of encoding anything.
        If ClientTerm Is Nothing Then
            client = ElixirData.GetClientID
            If String.IsNullOrWhiteSpace(client) Then Return Nothing
        Else
            client = ClientTerm.GetString(ctx)
            ' A supplied term must give a non-blank value, which is trimmed before encoding;
            ' stored IDs from ElixirData are passed on untrimmed.
            If String.IsNullOrWhiteSpace(client) Then Throw New RuleException(ClientTerm.Node, "Client ID term must have a value.")

            client = client.Trim
        End If

        Dim instance As String

        ' The same rules apply as for the client ID. The client is resolved first, so a blank
        ' stored client returns Nothing before the instance is looked at.
        If InstanceTerm Is Nothing Then
            instance = ElixirData.GetInstanceID
            If String.IsNullOrWhiteSpace(instance) Then Return Nothing
        Else
            instance = InstanceTerm.GetString(ctx)
            If String.IsNullOrWhiteSpace(instance) Then Throw New RuleException(InstanceTerm.Node, "Instance ID term must have a value.")

            instance = instance.Trim
        End If

        Dim licenseKey As String = ElixirLicenseKey.Encode(client, instance)

        Return licenseKey
    End Function

#End Region

#Region "Inner Classes"

    Friend NotInheritable Class Factory
        Inherits TermFactory

        Friend Sub New()
            ' Zero to two terms are accepted, matching the optional client-id and instance-id
            ' terms registered below.
            MyBase.New("get-license-key", 0, 2)

            RegisterStringTerm("client-id")
            RegisterStringTerm("instance-id")
        End Sub

        Public Overrides Function Create(node As TreeNode) As Term
            Return New GetLicenseKey(node)
        End Function
    End Class

#End Region

End Class
End Namespace
