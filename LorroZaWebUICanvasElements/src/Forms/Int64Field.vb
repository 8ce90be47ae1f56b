' Defines a 64-bit integer field element and the feature that edits its display format. The
' feature holds a FormatEditorDTO of Int64 type. Load copies the target's Format string into it
' and Save copies it back, leaving ColumnFormat, Value and Placeholder untouched.
Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Web.UI.FeatureSets.Editors
Imports LorroZa.Web.UI.FeatureSets.Editors.FormatEditor
Imports LorroZa.Web.UI.FeatureSets.ResourceResolvers

Namespace Forms

    Public Class Int64Field
        Inherits ExtensionField
        Implements ITextInputField

        Public Property ColumnFormat As String
        Public Property Format As String

        <MapsToAttribute>
        Public Property Placeholder As String Implements ITextInputField.Placeholder
        Public Property Value As String


        Public Sub New()
            Me.ComponentName = "Int64 Field"
            Me.ComponentScript = "PDJS.Canvas.Core.Forms.Int64Field"
            ' Height and MaxHeight are both 50, so the element cannot grow taller than its initial
            ' height.
            Me.Height = 50
            Me.MaxHeight = 50
        End Sub
    End Class

    <ResourceAssignment(GetType(CanvasRx), "Int64Field")>
    Public Class Int64FieldFeature
        Inherits Feature(Of Int64Field)

        Public Sub New(context As TargetContext)
            MyBase.New(context)
        End Sub

        <FormatEditor>
        Public Property Format As New FormatEditorDTO(FormatEditorDTO.FormatType.Int64, 0)

        Public Overrides Sub Load()
            Format.Format = Target.Format
        End Sub
        Public Overrides Sub Save()
            Target.Format = Me.Format.Format
        End Sub
    End Class

End Namespace
