Imports System.Runtime.Serialization
Imports Sydatra.Services.Collections

Namespace Storage

    ''' <summary>
    ''' Represents a request to pack files from a repository into a compressed container.
    ''' </summary>
    
    <DataContract([Namespace]:="http://schemas.garvira.com/v5.3.0/services")>
    Public NotInheritable Class PackFilesRequest

        ''' <summary>
        ''' Gets or sets the IDs of the files to pack.
        ''' </summary>
        
        <DataMember()>
        Public Property FileIDs() As IntegerCollection

        Public Sub New()
            ' Callers can add IDs directly to this list. If a received message omits FileIDs, it
            ' may be Nothing, because deserialization skips this constructor.
            FileIDs = New IntegerCollection()
        End Sub

    End Class

End Namespace
