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

        ' As for elements: items can be created, are not destroyed and have nothing of their own
        ' to reset or save unless a subclass says otherwise.
        Public Overridable ReadOnly Property IsCreatable As Boolean = True Implements ICollectionItem.IsCreatable

        Public Overridable ReadOnly Property IsDestroyable As Boolean = False Implements ICollectionItem.IsDestroyable

        Public Overridable Sub Destroy() Implements ICollectionItem.Destroy
        End Sub

        Public Overridable Sub ResetDesign() Implements ICollectionItem.ResetDesign
        End Sub

        Public Overridable Function SaveDesign() As Boolean Implements ICollectionItem.SaveDesign
            Return True
        End Function

    End Class

End Namespace
