' A form field that links a record to another entity, stored by integer ID in an entity column.
' LoadActual reads the stored ID and resolves it through the canvas context. It caches the
' entity's name and type details for rendering, or drops the ID when the entity cannot be found.
' It also records the column's view and a view-state ID built for the current user. SaveField
' checks a newly chosen entity before writing the ID, and ValidateField enforces only the required
' rule.
Imports System.Runtime.Serialization
Imports LorroZa.Core
Imports LorroZa.Core.Extensions
Imports LorroZa.Core.Queries
Imports Sydatra.Data.Types

Namespace Forms
    <ElementName(GetType(ElementNames))>
    <DataContract(Namespace:="http://schemas.fieldforms.example/v6.0.0/canvas")>
    Public NotInheritable Class EntityField
        Inherits ExtensionField(Of EntityColumn)

        Public Property EntityID As Integer?
        Public Property EntityName As String
        Public Property EntityTypeIcon As String
        Public Property EntityTypeName As String
        Public Property ViewID As Integer
        Public Property ViewStateID As String

        Public Overrides Sub LoadActual(ctx As ICanvasContext)
            MyBase.LoadActual(ctx)
            If Column IsNot Nothing Then
                EntityID = GetValue(ctx)
                If EntityID.HasValue Then
                    ' This field needs to resolve the entity in order to render the appropriate item card markup.
                    Dim entity = ctx.GetEntity(EntityID.Value, Nothing)
                    If entity Is Nothing Then
                        ' An unresolvable stored ID is treated as no link, so the field renders
                        ' empty rather than pointing at a missing entity.
                        EntityID = Nothing
                    Else
                        ' Save the entity properties in the field for integrity and ease of access
                        EntityName = entity.Name
                        EntityTypeIcon = entity.Type.Icon
                        EntityTypeName = entity.Type.Name
                    End If
                End If

                ' Save the load view ID for this column to the field.
                ViewID = Column.View.Id

                ' The view-state ID is derived from both the current user and the view, so two
                ' users on the same view get separate IDs.
                Dim idb As New ViewStateIDProvider() With {
                    .UserID = ctx.GetCurrentUserID(),
                    .ViewID = ViewID
                }
                ViewStateID = idb.GetID()
            End If
        End Sub

        Public Overrides Function SaveField(ctx As ICanvasContext) As Boolean
            If Not MyBase.SaveField(ctx) Then Return False

            If EntityID.HasValue Then
                Dim val = GetValue(ctx)
                ' The checks run only when the selection changed. For example, stored 42 with
                ' EntityID 42 skips them, while stored Nothing or 42 with EntityID 7 runs them.
                If Not val.HasValue OrElse val.Value <> EntityID.Value Then
                    ' Validate whether the user has permission to link this entity.
                    Dim entity = ctx.GetEntity(EntityID.Value, Nothing)

                    If entity Is Nothing Then
                        Throw New ValidationException("Selected entity not found.")
                    End If

                    ' The user must be able to read the entity they link, not merely edit this
                    ' form.
                    If Not entity.ACL.HasPermissions(Services.Security.Permissions.Entity.Read, Nothing) Then
                        Throw New ValidationException("You do not have read permissions on the selected entity.")
                    End If

                    ' The column limits which entity types may be linked; the check uses the
                    ' entity's type ID.
                    If Not Column.IsValid(entity.Type.Id) Then
                        Throw New ValidationException("Selected entity not allowed.")
                    End If
                End If
            End If

            ' Also reached when EntityID is Nothing, which clears the stored link.
            SetValue(ctx, EntityID)

            Return True
        End Function

        Public Overrides Function ValidateField() As Boolean
            If Not MyBase.ValidateField Then Return False

            If Not EntityID.HasValue AndAlso Me.IsRequired Then
                Throw New ValidationException(My.Resources.FIELD_IS_REQUIRED, GetLabel())
            End If

            Return True
        End Function

        Private Function GetValue(ctx As ICanvasContext) As Integer?
            Dim columnValue = ctx.GetObject(Column)

            If columnValue Is Nothing Then
                Return Nothing
            Else
                ' A non-null stored value must convert to Integer, or CType throws.
                Return CType(columnValue, Integer)
            End If
        End Function

        Private Sub SetValue(ctx As ICanvasContext, val As Integer?)
            If val.HasValue Then
                ctx.SetObject(Column, val.Value)
            Else
                ctx.SetObject(Column, Nothing)
            End If
        End Sub
    End Class
End Namespace
