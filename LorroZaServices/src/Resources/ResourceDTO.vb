' Abstract data contract that holds the identity, naming and audit fields shared by resources such
' as files; derived contracts serialize these base members first.
Imports System.Runtime.Serialization

Namespace Resources
    <DataContract([Namespace]:="http://schemas.garvira.com/v5.3.0/services", Name:="Resource")>
    Public MustInherit Class ResourceDTO

        ''' <summary>
        ''' Id and ParentId are nullable, so a resource can be sent without an identifier or a
        ''' parent.
        ''' </summary>
        <DataMember>
        Public Property Id As Guid?

        <DataMember>
        Public Property ParentId As Guid?

        <DataMember>
        Public Property [Name] As String

        <DataMember>
        Public Property [Path] As String

        <DataMember>
        Public Property [CreatedBy] As String

        <DataMember>
        Public Property [CreatedDate] As DateTime?

        <DataMember>
        Public Property [ChangedBy] As String

        <DataMember>
        Public Property [ChangedDate] As DateTime?

    End Class
End Namespace
