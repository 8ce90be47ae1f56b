' Pairs a whole-number form field with the editor feature for its display format. Load copies the
' field's Format string into the editor's DTO, and Save copies it back, so an edit reaches the
' field only through Save. The field is an extension field of fixed height 50 with a placeholder.
Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Web.UI.FeatureSets.Editors
Imports LorroZa.Web.UI.FeatureSets.ResourceResolvers

Namespace Forms

    <ResourceAssignment(GetType(CanvasRx), "Int32Field")>
    Public Class Int32FieldFeature
        Inherits Feature(Of Int32Field)

        Public Sub New(context As TargetContext)
            MyBase.New(context)
        End Sub

        ''' <summary>
        ''' Starts as an Int32-type format editor; Load then replaces its Format text.
        ''' </summary>
        <FormatEditor>
        Public Property Format As New FormatEditor.FormatEditorDTO(FormatEditor.FormatEditorDTO.FormatType.Int32, 0)

        Public Overrides Sub Load()
            Me.Format.Format = Target.Format
        End Sub

        Public Overrides Sub Save()
            Target.Format = Me.Format.Format
        End Sub

    End Class

    Public Class Int32Field
        Inherits ExtensionField
        Implements ITextInputField

        Public Sub New()

            'Default Values
            ComponentName = "Int32 Field"
            ComponentScript = "PDJS.Canvas.Core.Forms.Int32Field"
            Height = 50
            MaxHeight = 50

        End Sub

        'Hydratable Properties
        Public Property ColumnFormat As String
        Public Property Format As String

        <MapsToAttribute>
        Public Property Placeholder As String Implements ITextInputField.Placeholder
        ''' <summary>
        ''' Held as text, not as an integer.
        ''' </summary>
        Public Property Value As String

    End Class

End Namespace
