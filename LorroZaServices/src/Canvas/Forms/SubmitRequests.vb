Imports System.Runtime.Serialization
Imports LorroZa.Services.Canvas.Forms
Imports LorroZa.Services.Security

Namespace Canvas.Forms

    ''' <summary>
    ''' Base data contract for all submit class requests.
    ''' </summary>
    <DataContract(Namespace:="http://schemas.garvira.com/v5.3.0/services")>
    Public MustInherit Class SubmitRequest

        ''' <summary>
        ''' The document to save.
        ''' </summary>
        ''' <value>The document.</value>
        <DataMember()>
        Public Property Document As DocumentDTO

    End Class

    ''' <summary>
    ''' Data contract for request of create entity.
    ''' </summary>
    <DataContract(Namespace:="http://schemas.garvira.com/v5.3.0/services")>
    Public NotInheritable Class CreateEntityRequest
        Inherits SubmitRequest

        ''' <summary>
        ''' Gets or sets the type of the entity.
        ''' </summary>
        ''' <value>The type of the entity.</value>
        <DataMember()>
        Public Property EntityTypeID As Integer

        ''' <summary>
        ''' The optional ACL of the entity.
        ''' </summary>
        ''' <value>
        ''' The ACL.
        ''' </value>
        <DataMember()>
        Public Property ACL As ACL_DTO

    End Class

    ''' <summary>
    ''' Data contract for request of edit entity.
    ''' </summary>
    <DataContract(Namespace:="http://schemas.garvira.com/v5.3.0/services")>
    Public NotInheritable Class EditEntityRequest
        Inherits SubmitRequest

        ''' <summary>
        ''' Gets or sets the ID of entity to update.
        ''' </summary>
        ''' <value>The entity ID.</value>
        <DataMember()>
        Public Property EntityID As Integer

        ''' <summary>
        ''' The optional ACL of the entity.
        ''' </summary>
        ''' <value>
        ''' The ACL.
        ''' </value>
        <DataMember()>
        Public Property ACL As ACL_DTO

    End Class

    ''' <summary>
    ''' Data contract for request of create file.
    ''' </summary>
    <DataContract(Namespace:="http://schemas.garvira.com/v5.3.0/services")>
    Public NotInheritable Class CreateFileRequest
        Inherits SubmitRequest

        ''' <summary>
        ''' Gets or sets the ID of the entity that the file is attached to.
        ''' </summary>
        ''' <value>The entity ID.</value>
        <DataMember()>
        Public Property ParentID As Integer

        ''' <summary>
        ''' Gets or sets the ID of the folder that will contain the file.
        ''' </summary>
        ''' <value>The folder ID.</value>
        <DataMember()>
        Public Property FolderID As Integer

        ''' <summary>
        ''' Gets or sets the document's type ID.
        ''' </summary>
        ''' <value>The document type identifier.</value>
        <DataMember()>
        Public Property DocTypeID As Integer

        ''' <summary>
        ''' Gets or sets the name of the file.
        ''' </summary>
        ''' <value>The name.</value>
        <DataMember()>
        Public Property Name As String

        ''' <summary>
        ''' Gets or sets the file path.
        ''' </summary>
        ''' <value>The file path.</value>
        <DataMember()>
        Public Property FilePath As String

    End Class

    ''' <summary>
    ''' Data contract for request of edit file.
    ''' </summary>
    <DataContract(Namespace:="http://schemas.garvira.com/v5.3.0/services")>
    Public NotInheritable Class EditFileRequest
        Inherits SubmitRequest

        ''' <summary>
        ''' Gets or sets the ID of the file to edit.
        ''' </summary>
        ''' <value>The file ID.</value>
        <DataMember()>
        Public Property FileID As Integer

        ''' <summary>
        ''' Gets or sets the document's type ID.
        ''' </summary>
        ''' <value>The document type identifier.</value>
        <DataMember()>
        Public Property DocumentTypeID As Integer?

    End Class


    ''' <summary>
    ''' Data contract for request of create list data.
    ''' </summary>
    <DataContract(Namespace:="http://schemas.garvira.com/v5.3.0/services")>
    Public NotInheritable Class CreateListDataRequest
        Inherits SubmitRequest

        ''' <summary>
        ''' Gets or sets the ID of list folder to be added to.
        ''' </summary>
        ''' <value>The folder ID.</value>
        <DataMember()>
        Public Property FolderID As Integer

        ''' <summary>
        ''' Gets or sets the ID of the extension that owns the list folder to be added to.
        ''' </summary>
        ''' <value>The Extension ID.</value>
        <DataMember()>
        Public Property ExtensionID As Integer

        ''' <summary>
        ''' Gets or sets the ID of the entity that the row will be associated with.
        ''' </summary>
        ''' <value>The entity ID.</value>
        <DataMember()>
        Public Property EntityID As Integer

    End Class

    ''' <summary>
    ''' Data contract for request of edit list data.
    ''' </summary>
    <DataContract(Namespace:="http://schemas.garvira.com/v5.3.0/services")>
    Public NotInheritable Class EditListDataRequest
        Inherits SubmitRequest

        ''' <summary>
        ''' Gets or sets the ID of list folder to be edited.
        ''' </summary>
        ''' <value>The folder ID.</value>
        <DataMember()>
        Public Property FolderID As Integer

        ''' <summary>
        ''' Gets or sets the ID of the extension that owns the list folder to be added to.
        ''' </summary>
        ''' <value>The Extension ID.</value>
        <DataMember()>
        Public Property ExtensionID As Integer

        ''' <summary>
        ''' Gets or sets the ID of the entity that the row will be associated with.
        ''' </summary>
        ''' <value>The entity ID.</value>
        <DataMember()>
        Public Property EntityID As Integer

        ''' <summary>
        ''' Gets or sets the row identifiers.
        ''' </summary>
        ''' <value>
        ''' The row identifiers.
        ''' </value>
        <DataMember()>
        Public Property RowIDs As New List(Of Integer)

    End Class

    ''' <summary>
    ''' Data contract for request of submit form.
    ''' </summary>
    <DataContract(Namespace:="http://schemas.garvira.com/v5.3.0/services")>
    Public NotInheritable Class SubmitFormRequest
        Inherits SubmitRequest

        ''' <summary>
        ''' Gets or sets the ID of the entity that the row will be associated with.
        ''' </summary>
        ''' <value>The entity ID.</value>
        <DataMember()>
        Public Property EntityID As Integer

        ''' <summary>
        ''' Gets or sets the button that triggered form submission.
        ''' </summary>
        ''' <value>The button that triggered form submission.</value>
        <DataMember()>
        Public Property FormButtonID As Guid

    End Class

    ''' <summary>
    ''' Data contract for request of perform form validation.
    ''' </summary>
    <DataContract(Namespace:="http://schemas.garvira.com/v5.3.0/services")>
    Public NotInheritable Class ValidateRequest
        Inherits SubmitRequest

    End Class

End Namespace
