' Editing feature for a resource file's metadata: Load copies the target's values into its
' properties, the editor attributes decide how each is shown, and Save writes back only Name,
' Description and IsStatic. The Lock-marked fields (URL, MIME type and audit fields) are filled on
' Load for display and are never saved. Dates become strings through DateToString before display.
Imports LorroZa.Services.Resources
Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Web.UI.FeatureSets.Editors.Modifiers
Imports LorroZa.Web.UI.FeatureSets.Editors
Imports LorroZa.Web.UI.FeatureSets.ResourceResolvers

Namespace Resources

    <ResourceAssignment(GetType(Web.Resources.Features), "ResourceFile")>
    Public Class FileGeneralFeature
        Inherits Feature(Of FileMetadataUIO)

        Sub New(parent As TargetContext)
            MyBase.New(parent)
        End Sub

        Public Property Id As Guid?

        <Order(1), Required, StringEditor(Max:=255), MapErrorCodes(Tokens.ErrorCodes.NameReserved)>
        Public Property Name As String

        <Order(3), TextAreaEditor, MapErrorCodes(Tokens.ErrorCodes.DescriptionTooLong)>
        Public Property Description As String

        ''' <summary>
        ''' The Ignore attribute names HasTextExtension as a string, so renaming that method would
        ''' silently detach it from this property.
        ''' </summary>
        <Order(1), Ignore("HasTextExtension", False), BooleanEditor>
        Public Property IsStatic As Boolean

        <Order(1), Lock, StringEditor()>
        Public Property Url As String

        <Order(2), Lock, StringEditor()>
        Public Property MimeType As String

        <Order(3), Lock, StringEditor()>
        Public Property CreatedBy As String

        <Order(4), Lock, StringEditor()>
        Public Property CreatedDate As String

        <Order(5), Lock, StringEditor()>
        Public Property ChangedBy As String

        <Order(6), Lock, StringEditor()>
        Public Property ChangedDate As String

        ''' <summary>
        ''' Reports only the target's ID, under the key "id", as the result of the edit.
        ''' </summary>
        Public Overrides Function GetResultData() As Dictionary(Of String, Object)
            Return New Dictionary(Of String, Object) From {
                {"id", Me.Target.ID}
                }
        End Function

        Public Overrides Sub Load()
            With Me.Target
                ChangedBy = .ChangedBy
                ' An unset audit date becomes an empty string, not a placeholder.
                ChangedDate = DateToString(.ChangedDate)
                CreatedBy = .CreatedBy
                CreatedDate = DateToString(.CreatedDate)

                Me.Id = .ID
                Me.Name = .Name
                Me.Description = .Description
                Me.IsStatic = .IsStatic
                Me.Url = .URL
                Me.MimeType = .MimeType
            End With
        End Sub

        Public Overrides Sub Save()
            With Me.Target
                .Name = Me.Name
                .Description = Me.Description
                .IsStatic = Me.IsStatic
            End With

        End Sub

        Public Function HasTextExtension() As Boolean
            Return Me.Target.IsTextFile
        End Function

        ''' <summary>
        ''' Returns an empty string for a missing value. With no format it uses DateTime's default
        ''' ToString, which follows the current culture; otherwise it uses the given format string.
        ''' </summary>
        Public Function DateToString(ByVal value As DateTime?, Optional ByVal format As String = Nothing) As String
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
