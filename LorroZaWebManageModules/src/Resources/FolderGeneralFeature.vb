' Editing feature for a resource folder: Load copies the name, path and audit details from the
' target, and Save writes back only the name. The path and audit fields are locked and carry
' Ignore("IsCreate", True), which links them by name to IsCreate; IsCreate asks the arbiter
' whether a create is still required.
Imports LorroZa.Services.Resources
Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Web.UI.FeatureSets.Editors.Modifiers
Imports LorroZa.Web.UI.FeatureSets.Editors
Imports LorroZa.Web.UI.FeatureSets.ResourceResolvers


Namespace Resources

    <ResourceAssignment(GetType(Web.Resources.Features), "ResourceFolder")>
    Public Class FolderGeneralFeature
        Inherits Feature(Of FolderUIO)

        Sub New(parent As TargetContext)
            MyBase.New(parent)
        End Sub

        Public Property Id As Guid?

        <Order(1), Required, StringEditor(Max:=255), MapErrorCodes(Tokens.ErrorCodes.FolderNameInvalid)>
        Public Property Name As String

        <Order(1), Lock, Ignore("IsCreate", True), StringEditor()> Public Property Path As String

        <Order(2), Lock, Ignore("IsCreate", True), StringEditor()> Public Property CreatedBy As String

        <Order(3), Lock, Ignore("IsCreate", True), StringEditor()> Public Property CreatedDate As String

        <Order(4), Lock, Ignore("IsCreate", True), StringEditor()> Public Property ChangedBy As String

        <Order(5), Lock, Ignore("IsCreate", True), StringEditor()> Public Property ChangedDate As String


        ''' <summary>
        ''' Returns only the target's Id, under the key "id".
        ''' </summary>
        Public Overrides Function GetResultData() As Dictionary(Of String, Object)
            Return New Dictionary(Of String, Object) From {
                {"id", Me.Target.Id}
                }
        End Function


        Public Overrides Sub Load()
            With Me.Target
                ChangedBy = .ChangedBy
                ChangedDate = DateToString(.ChangedDate)
                CreatedBy = .CreatedBy
                CreatedDate = DateToString(.CreatedDate)
                Id = .Id
                Name = .Name
                Path = .Path
            End With
        End Sub


        ''' <summary>
        ''' Only the name is editable; the path and audit values are loaded for display only.
        ''' </summary>
        Public Overrides Sub Save()
            Me.Target.Name = Me.Name
        End Sub

        ''' <summary>
        ''' Private, but reached by name from the Ignore attributes above, so its name must stay in
        ''' step with them.
        ''' </summary>
        Private Function IsCreate() As Boolean
            Return Me.Arbiter.IsCreateRequired
        End Function


        ''' <summary>
        ''' Same behaviour as in the file feature: an empty string when unset, and culture default
        ''' formatting unless a format is given.
        ''' </summary>
        Private Function DateToString(ByVal value As DateTime?, Optional ByVal format As String = Nothing) As String
            Dim result = ""

            If value.HasValue Then
                If format IsNot Nothing Then
                    result = value.Value.ToString(format)
                Else
                    result = value.Value.ToString
                End If
            End If

            Return result
        End Function


    End Class

End Namespace
