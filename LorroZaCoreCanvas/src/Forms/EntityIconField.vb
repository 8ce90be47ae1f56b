' Edits an entity's icon string as a built-in form field that is allowed on page, form and modal
' canvases. Runtime load labels the field from the entity type and copies the entity's icon into
' Value. ValidateField trims and checks Value, and SaveField writes it to the entity or throws
' when the context has no entity.
Imports System.Runtime.Serialization
Imports Sydatra.Core.Extensions
Imports Sydatra.Data.Entities
Imports LorroZa.Core.Metadata
Imports LorroZa.Services.Canvas

Namespace Forms

    ''' <summary>
    ''' A form field that maintains the icon of an entity.
    ''' </summary>
    <AllowedTypes(CanvasType.PAGE, CanvasType.FORM, CanvasType.MODAL)>
    <ElementName(GetType(ElementNames))>
    <DataContract(Namespace:=CanvasElement.CanvasNS)>
    Public NotInheritable Class EntityIconField : Inherits BuiltInField

#Region " CONSTANTS "

        Private Const DEFAULT_LABEL As String = "Entity Icon"
        Private Const LABEL_SUFFIX As String = " Icon"
        Private Const MAX_LENGTH As Integer = 50

#End Region

#Region " PROPERTIES "

        ''' <summary>
        ''' Has no DataMember attribute, so it is not serialized with the field. LoadActual fills it
        ''' and SaveField reads it.
        ''' </summary>
        Public Property Value As String

#End Region

#Region " LOADING "

        ''' <summary>
        ''' Example: an entity type named Project gives "Project Icon". With neither a loaded entity
        ''' nor an entity type, the label stays "Entity Icon".
        ''' </summary>
        Public Overrides Sub LoadActual(ctx As ICanvasContext)
            MyBase.LoadActual(ctx)

            ' set default label
            DefaultLabel = DEFAULT_LABEL

            ' load entity
            Dim entity = ctx.GetEntity()
            If entity IsNot Nothing Then

                ' update label & buffer value
                DefaultLabel = entity.Type.Name & LABEL_SUFFIX
                Value = entity.Icon

            ElseIf ctx.EntType IsNot Nothing Then ' update label
                DefaultLabel = ctx.EntType.Name & LABEL_SUFFIX
            End If

        End Sub

        Public Overrides Sub LoadDesign()
            MyBase.LoadDesign()

            ' set default label
            DefaultLabel = DEFAULT_LABEL

        End Sub

#End Region

#Region " SAVE METHODS "

        ''' <summary>
        ''' Assigns Value unchanged, so only ValidateField trims or checks it.
        ''' </summary>
        Public Overrides Function SaveField(ctx As ICanvasContext) As Boolean
            If Not MyBase.SaveField(ctx) Then Return False

            ' get entity
            Dim entity = ctx.GetEntity()
            If entity Is Nothing Then
                Throw New ValidationException("Entity not found.")
            Else
                entity.Icon = Value
            End If

            Return True

        End Function

#End Region

#Region " RESPONSE "

        ''' <summary>
        ''' Trimming may leave Nothing, which throws only for a required field. Otherwise, markup
        ''' throws, and a 51-character value exceeds the limit while 50 characters pass.
        ''' </summary>
        Public Overrides Function ValidateField() As Boolean
            If Not MyBase.ValidateField() Then Return False

            ' trim value
            Value = Value.TrimOrNull()

            If Value Is Nothing Then
                If IsRequired Then
                    Throw New ValidationException(My.Resources.FIELD_IS_REQUIRED, GetLabel())
                End If
            Else

                ' check for HTML
                If Value.ContainsMarkup() Then
                    Throw New ValidationException(My.Resources.MARKUP_NOT_ALLOWED)
                End If

                'check length
                If Value.Length > MAX_LENGTH Then
                    Throw New ValidationException(My.Resources.VALUE_TOO_LONG, MAX_LENGTH)
                End If
            End If

            Return True
        End Function

#End Region

    End Class

End Namespace
