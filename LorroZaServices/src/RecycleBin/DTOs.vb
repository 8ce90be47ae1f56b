Imports System.Runtime.Serialization


Namespace RecycleBin

    ''' <summary>
    ''' EntityIds has no initializer and stays Nothing until assigned. The name also exists in the
    ''' Reports namespace, so code importing both must qualify it.
    ''' </summary>
    <DataContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services")> _
    Public NotInheritable Class DeleteRequest

        ''' <summary>
        ''' Gets or sets the entities to be deleted.
        ''' </summary>
        <DataMember()> _
        Public Property EntityIds As List(Of Integer)

    End Class

    ''' <summary>
    ''' EntityIds starts as Nothing here as well.
    ''' </summary>
    <DataContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services")> _
    Public NotInheritable Class PurgeRequest

        ''' <summary>
        ''' Gets or sets the entities to be purged.
        ''' </summary>
        <DataMember()> _
        Public Property EntityIds As List(Of Integer)

        ''' <summary>
        ''' Sent as given and False unless set. Its effect is decided by the service.
        ''' </summary>
        <DataMember()> _
        Public Property RemoveActiveReferences As Boolean

    End Class

    ''' <summary>
    ''' EntityIds starts as Nothing until assigned.
    ''' </summary>
    <DataContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services")> _
    Public NotInheritable Class RestoreRequest

        ''' <summary>
        ''' Gets or sets the entities to be restored.
        ''' </summary>
        <DataMember()> _
        Public Property EntityIds As List(Of Integer)

    End Class

End Namespace
