Imports System.Runtime.Serialization

Namespace Canvas

    <DataContract(Namespace:="http://schemas.vendor.example/v6.0.0/canvas")> _
    Public MustInherit Class CollectionItem
        Implements ICollectionItem

        <DataMember(Order:=0)> _
        Public Property ID As Guid Implements ICollectionItem.ID

        Protected Sub New()
            ' Each new item gets a fresh Guid; use the id overload to keep an existing identity.
            Me.ID = Guid.NewGuid
        End Sub

        Protected Sub New(id As Guid)
            Me.ID = id
        End Sub

    End Class

End Namespace
