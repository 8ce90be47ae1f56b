Imports System.Runtime.Serialization
Imports LorroZa.Services.Rules

Namespace Canvas.Forms

    ''' <summary>
    ''' Base data contract for all submit class responses.
    ''' </summary>
    <DataContract(Namespace:="http://schemas.garvira.com/v5.3.0/services")>
    Public MustInherit Class SubmitResponse
        Inherits ScriptResponse

        ''' <summary>
        ''' Gets or sets the validation errors.
        ''' </summary>
        ''' <value>The validation errors.</value>
        <DataMember()>
        Public Property ValidationErrors As ValidationErrors


        ''' <summary>
        ''' Gets a value indicating whether this response has validation errors.
        ''' </summary>
        ''' <value><c>true</c> if this instance has validation errors; otherwise, <c>false</c>.</value>
        Public ReadOnly Property HasValidationErrors As Boolean
            Get
                ' Checks for Nothing as well as emptiness, because DataContractSerializer does not
                ' run constructors, so a received response can lack the collection.
                Return ValidationErrors IsNot Nothing AndAlso ValidationErrors.Count > 0
            End Get
        End Property

        ''' <summary>
        ''' Initializes a new instance of the <see cref="SubmitResponse" /> class.
        ''' </summary>
        Protected Sub New()
            ' Starts empty so code that builds a response can add errors keyed by field Guid
            ' without first checking for Nothing.
            ValidationErrors = New ValidationErrors()
        End Sub

    End Class

    ''' <summary>
    ''' Data contract for the validation errors of a submission, keyed by field ID.
    ''' </summary>
    <CollectionDataContract(Namespace:="http://schemas.garvira.com/v5.3.0/services", ItemName:="Field", KeyName:="ID", ValueName:="Error")>
    Public NotInheritable Class ValidationErrors
        Inherits Dictionary(Of Guid, String)

    End Class
End Namespace
