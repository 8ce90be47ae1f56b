' Contract for objects that expose an access control list and an integer security ID.
Namespace Security

    Public Interface ISecurable

        ReadOnly Property ACL As IACL
        ReadOnly Property SecurableID As Integer

    End Interface

End Namespace
