Imports System.Runtime.Serialization

Namespace Canvas.Forms

    ''' <summary>
    ''' The data contract for the response of a form submission.
    ''' </summary>
    <DataContract(Namespace:="http://schemas.garvira.com/v5.3.0/services")>
    Public NotInheritable Class EntityResponse
        Inherits SubmitResponse

        ''' <summary>
        ''' The ID of entity that was created or modified.
        ''' </summary>
        ''' <value>The entity ID.</value>
        <DataMember()>
        Public Property EntityID As Integer

        ''' <summary>
        ''' The name of entity that was created or modified.
        ''' </summary>
        ''' <value>The entity name.</value>
        <DataMember()>
        Public Property EntityName As String

    End Class

    ''' <summary>
    ''' The data contract for the response of file submission.
    ''' </summary>
    <DataContract(Namespace:="http://schemas.garvira.com/v5.3.0/services")>
    Public NotInheritable Class FileResponse
        Inherits SubmitResponse

        ''' <summary>
        ''' The ID of file that was created or modified.
        ''' </summary>
        ''' <value>The entity ID.</value>
        <DataMember()>
        Public Property FileID As Integer

        ''' <summary>
        ''' The name of file that was created or modified.
        ''' </summary>
        ''' <value>The entity name.</value>
        <DataMember()>
        Public Property FileName As String

    End Class


    ''' <summary>
    ''' The data contract for the response of list data submission.
    ''' </summary>
    <DataContract(Namespace:="http://schemas.garvira.com/v5.3.0/services")>
    Public NotInheritable Class ListDataResponse
        Inherits SubmitResponse

        ''' <summary>
        ''' The ID of entity that's associated with this list.
        ''' </summary>
        ''' <value>The entity ID.</value>
        <DataMember()>
        Public Property EntityID As Integer

        ''' <summary>
        ''' The ID of entity that was created or modified.
        ''' </summary>
        ''' <value>The entity ID.</value>
        <DataMember()>
        Public Property RowID As Integer

    End Class


    ''' <summary>
    ''' The data contract for the response of form validation.
    ''' </summary>
    <DataContract(Namespace:="http://schemas.garvira.com/v5.3.0/services")>
    Public NotInheritable Class ValidateResponse
        Inherits SubmitResponse

    End Class

End Namespace
