' Carries a permission's name, numeric value and whether it is basic, as AclModel.GetPermissions
' sends it to the client.
Namespace Security

    Public Class PermissionModel

        Public Sub New(name As String, value As Integer, isBasic As Boolean)
            Me.name = name
            Me.value = value
            Me.isBasic = isBasic
        End Sub

#Region "properties"

        Public Property isBasic As Boolean
        Public Property name As String
        Public Property value As Integer

#End Region

    End Class

End Namespace
