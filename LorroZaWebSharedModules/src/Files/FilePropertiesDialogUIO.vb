' Data object shared by the file properties features and arbiter, holding the canvas document,
' entity identity and names, extra properties and security.
Imports LorroZa.Web.UI.Canvas
Imports LorroZa.Web.Shared.Modules.Security
Imports LorroZa.Web.Shared.Modules.Entities

Namespace Files

    Public Class FilePropertiesDialogUIO

        Public Property Document As Document

        Public Property EntityID As Integer?
        Public Property EntityName As String
        Public Property EntityTypeID As Integer
        Public Property EntityTypeName As String
        Public Property Properties As EntityPropertiesUIO
        Public Property Security As SecurityUIO

    End Class

End Namespace
