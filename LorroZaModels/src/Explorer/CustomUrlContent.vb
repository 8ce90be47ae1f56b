' Builds a custom URL page for one entity. The constructor copies the form's navigation flag and
' its URL, after the URL's data tags have been replaced through the data tag service for this
' entity's id.
Imports LorroZa.Core
Imports LorroZa.Core.Explorer
Imports LorroZa.Services.DataTags

Namespace Explorer
Public Class CustomUrlContent
    Inherits ExplorerContent(Of CustomForm)

#Region "Properties"
    Public Property URL() As String

    Public Property HideNavigation() As Boolean

#End Region

    Public Sub New(ByVal entity As EntityBase, ByVal folder As ExplorerFolder)
        MyBase.New(entity, folder)

        Populate()
    End Sub

    Private Sub Populate()
        Me.URL = Me.ReplaceTags(Form.URL)
        Me.HideNavigation = Form.IsNavigationHidden
    End Sub

    Private Function ReplaceTags(ByVal text As String) As String
        ' Null, empty or whitespace text is returned unchanged without a service call; otherwise,
        ' on an error response, the original text is quoted in the rule violation.
        If (String.IsNullOrWhiteSpace(text)) Then
            Return text
        End If

        Dim request = New DataTagRequest With {.EntityId = Me.EntityId, .Text = text}
        Dim service As IDataTagService = New DataTagServiceClient()

        Dim response = service.ReplaceTags(request)
        If response.HasError Then Web.RuleViolationManager.Throw("Data tags in '{0}' could not be replaced.", text)
        Return response.Data
    End Function
End Class
End Namespace
