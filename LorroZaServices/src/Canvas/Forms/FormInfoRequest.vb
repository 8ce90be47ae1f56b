Imports System.Runtime.Serialization

Namespace Canvas.Forms

    ''' <summary>
    ''' The data contract for get form requests.
    ''' </summary>
    <DataContract(Namespace:="http://schemas.garvira.com/v5.3.0/services")>
    Public NotInheritable Class FormInfoRequest

        ''' <summary>
        ''' Gets or sets the identifier of an entity to used to get the extension form.
        ''' </summary>
        ''' <value>The entity ID.</value>
        <DataMember()>
        Public Property EntityID As Integer?

        ''' <summary>
        ''' Gets or sets the identifier of an entity type to used to get the entity form.
        ''' </summary>
        ''' <value>The entity type ID.</value>
        <DataMember()>
        Public Property EntityTypeID As Integer?

        ''' <summary>
        ''' Gets or sets the parent identifier.
        ''' </summary>
        ''' <value>
        ''' The parent identifier.
        ''' </value>
        <DataMember()>
        Public Property ParentID As Integer?

    End Class

End Namespace
