' Renders an HTML template for one entity. The constructor reads the form resource's text,
' treating a missing resource as an empty string, and stores it after the data tag service has
' substituted this entity's values.
Imports LorroZa.Core
Imports LorroZa.Core.Explorer
Imports LorroZa.Services.DataTags

Namespace Explorer
Public Class HtmlTemplateContent
    Inherits ExplorerContent(Of HtmlTemplateForm)

#Region "Properties"
    Public Property HTML() As String

#End Region

    Public Sub New(ByVal entity As EntityBase, ByVal folder As ExplorerFolder)
        MyBase.New(entity, folder)

        Populate()
    End Sub

    Private Sub Populate()
        Dim content As String = Nothing
        If (Form.Resource IsNot Nothing) Then content = Form.Resource.GetStringContent()

        Me.HTML = Me.ReplaceTags(If(content, String.Empty))
    End Sub

    Private Function ReplaceTags(ByVal text As String) As String
        ' Blank text, including the empty string that a missing resource produces, is returned
        ' without calling the service.
        If (String.IsNullOrWhiteSpace(text)) Then
            Return text
        End If

        Dim request = New DataTagRequest With {.EntityId = Me.EntityId, .Text = text}
        Dim service As IDataTagService = New DataTagServiceClient()

        Dim response = service.ReplaceTags(request)
        If response.HasError Then Web.RuleViolationManager.Throw("The data tags of the HTML template could not be replaced.")
        Return response.Data
    End Function
End Class
End Namespace
