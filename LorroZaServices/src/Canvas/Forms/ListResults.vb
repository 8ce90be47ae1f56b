Imports System.Runtime.Serialization
Imports System.ServiceModel

Namespace Canvas.Forms

    ''' <summary>
    ''' The data contract for query users results
    ''' </summary>
    <DataContract([Namespace]:="http://schemas.garvira.com/v5.3.0/services")>
    Public NotInheritable Class UserResults

        ''' <summary>
        ''' Gets or sets the count of rows, if requested
        ''' </summary>
        ''' <value>
        ''' The count.
        ''' </value>
        <DataMember>
        Public Property Count As Long

        ''' <summary>
        ''' Gets or sets the UserResults.
        ''' </summary>
        ''' <value>The UserResults.</value>
        <DataMember>
        Public Property Users As New UserReferences

    End Class

    ''' <summary>
    ''' Data contract for UserReferences.
    ''' </summary>
    <DataContract([Namespace]:="http://schemas.garvira.com/v5.3.0/services")>
    Public NotInheritable Class UserReferenceDTO

        ''' <summary>
        ''' Gets or sets the user identifier.
        ''' </summary>
        ''' <value>
        ''' The user identifier.
        ''' </value>
        <DataMember>
        Public Property UserID As Integer

        ''' <summary>
        ''' Gets or sets the name of the user.
        ''' </summary>
        ''' <value>The name of the user.</value>
        <DataMember>
        Public Property UserName As String

    End Class

    ''' <summary>
    ''' Data contract for list of UserReferences
    ''' </summary>
    <CollectionDataContract([Namespace]:="http://schemas.garvira.com/v5.3.0/services", ItemName:="User")>
    Public NotInheritable Class UserReferences
        Inherits List(Of UserReferenceDTO)

    End Class

End Namespace
