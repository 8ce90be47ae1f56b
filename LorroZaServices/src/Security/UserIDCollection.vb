Imports System.Runtime.Serialization

Namespace Security
    ''' <summary>
    ''' Used to specify which users have access to some underlying object.
    ''' </summary>
    <CollectionDataContract(Namespace:="http://schemas.garvira.com/v5.3.0/services", ItemName:="ID")>
    Public NotInheritable Class UserIDCollection
        Inherits HashSet(Of Integer)

        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Duplicate IDs in ids collapse to one entry, and the set keeps no defined order.
        ''' </summary>
        Public Sub New(ids As IEnumerable(Of Integer))
            MyBase.New(ids)
        End Sub

    End Class

End Namespace
