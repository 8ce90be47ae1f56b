' A form field bound to a boolean extension column, holding a three-state value: true, false or
' unset (Nothing). LoadActual copies the column's icon and label and reads the stored value
' through the canvas context. SaveField writes the value back only after the base save succeeds,
' and ValidateField rejects an unset value when the field is required. LoadDesign copies only icon
' and label, because no context is available to read a value from.
Imports LorroZa.Core.Extensions

Namespace Forms
    <ElementName(GetType(ElementNames))>
    <System.Runtime.Serialization.DataContract(Namespace:="http://schemas.fieldforms.example/v6.0.0/canvas")>
    Public NotInheritable Class BooleanField
        Inherits ExtensionField(Of BooleanColumn)

        Public Property ItemIcon As String
        Public Property ItemLabel As String

        Public Property Value As Boolean?

        Public Overrides Sub LoadActual(ctx As ICanvasContext)
            MyBase.LoadActual(ctx)
            If Column IsNot Nothing Then
                ItemIcon = Column.Icon
                ItemLabel = Column.Label

                ' The value is read only when the column resolved, so a missing column leaves
                ' Value unchanged.
                Value = GetValue(ctx)
            End If
        End Sub

        Public Overrides Sub LoadDesign()
            MyBase.LoadDesign()
            If Column IsNot Nothing Then
                ItemIcon = Column.Icon
                ItemLabel = Column.Label
            End If
        End Sub

        Public Overrides Function SaveField(ctx As ICanvasContext) As Boolean
            If Not MyBase.SaveField(ctx) Then Return False

            ' Reached only when the base save passed its permission check; an unset Value clears
            ' the stored column value.
            SetValue(ctx, Me.Value)

            Return True
        End Function

        Public Overrides Function ValidateField() As Boolean
            If Not MyBase.ValidateField Then Return False

            ' False is a valid answer here; only Nothing fails the required check.
            If Not Me.Value.HasValue AndAlso Me.IsRequired Then
                Throw New ValidationException(My.Resources.FIELD_IS_REQUIRED, Me.GetLabel())
            End If

            Return True
        End Function

        Private Function GetValue(ctx As ICanvasContext) As Boolean?
            Dim columnValue = ctx.GetObject(Column)

            If columnValue Is Nothing Then
                Return Nothing
            Else
                ' Any non-null stored object goes through CBool, so the stored type must convert
                ' to Boolean.
                Return CBool(columnValue)
            End If
        End Function

        Private Sub SetValue(ctx As ICanvasContext, val As Boolean?)
            If val.HasValue Then
                ctx.SetObject(Column, val.Value)
            Else
                ctx.SetObject(Column, Nothing)
            End If
        End Sub

    End Class
End Namespace
