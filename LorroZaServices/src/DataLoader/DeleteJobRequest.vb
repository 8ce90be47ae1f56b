' Request listing the Guids of the data loader jobs to remove, sent through
' DataLoaderServiceClient.DeleteJobs.
Imports System.Runtime.Serialization
Imports Sydatra.Services.Collections

Namespace DataLoader

    <DataContract([Namespace]:="http://schemas.example/v5.3.0/services")>
    Public NotInheritable Class DeleteJobRequest

#Region " Public Properties "

        <DataMember()>
        Public Property JobIDs() As GuidCollection

#End Region

#Region " Public Constructors "

        Public Sub New()
            Me.JobIDs = New GuidCollection()
        End Sub

        ''' <summary>
        ''' JobIDs is set to a new collection before AddRange runs, so the append never targets
        ''' Nothing.
        ''' </summary>
        Public Sub New(ids As IEnumerable(Of Guid))
            Me.JobIDs = New GuidCollection()
            Me.JobIDs.AddRange(ids)
        End Sub

#End Region

    End Class

End Namespace
