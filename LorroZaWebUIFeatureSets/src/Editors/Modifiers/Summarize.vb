' Attribute that stamps a MicroEditor with "__label" and "__description" attributes. Apply asks
' GetLabel and GetDescription for each value; each returns the text passed to the constructor, or
' else resolves one from the feature and editor property carried by the event args.
Imports LorroZa.Web.UI.FeatureSets.ResourceResolvers

Namespace Editors.Modifiers

    <AttributeUsage(AttributeTargets.Property)>
    Public Class Summarize : Inherits EditorModifier

        Private _resxType As Type = Nothing
        Private _label As String = Nothing
        Private _description As String = Nothing


#Region " Constructors "

        Public Sub New()

        End Sub

        Public Sub New(resxType As Type)

            _resxType = resxType

        End Sub

        ''' <summary>
        ''' A lone string is taken as the description, so the label is left to be resolved.
        ''' </summary>
        Public Sub New(description As String)

            _description = description

        End Sub

        Public Sub New(label As String, description As String)
            _label = label
            _description = description
        End Sub

#End Region


        Public Overrides Sub Apply(args As EditorModifierEventArgs)

            Dim editor = TryCast(args.Editor, MicroEditor)
            If editor IsNot Nothing Then
                editor.Attributes.Add("__label", GetLabel(args))
                editor.Attributes.Add("__description", GetDescription(args))
            End If

        End Sub


        Private Function GetLabel(args As EditorModifierEventArgs) As String

            ' If short-circuits: a non-Nothing _label, even an empty string, is returned and no
            ' resolver is built.
            Return If(_label,
                New LabelResolver(args.Feature, args.EditorProperty).Resolve(args.Editor))

        End Function


        Private Function GetDescription(args As EditorModifierEventArgs) As String

            Return If(_description,
                New DescriptionResolver(args.Feature, args.EditorProperty).Resolve(args.Editor))

        End Function

    End Class

End Namespace
