' Defines the base for fields backed by an extension column, together with the feature that edits
' it. Load fills the feature from the field, taking ColumnName from DefaultLabel, while Save
' writes back only IsReadOnly; the four locked strings are shown but never saved. RegisterDynamics
' adds IsReadOnly as a server-registered dynamic after the base registrations.
Imports LorroZa.Services.Canvas.Forms
Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Web.UI.FeatureSets.Editors
Imports LorroZa.Web.UI.FeatureSets.Editors.Modifiers
Imports LorroZa.Web.UI.FeatureSets.ResourceResolvers

Namespace Forms

    <ResourceAssignment(GetType(CanvasRx), "ExtensionField")>
    Public Class ExtensionFieldFeature
        Inherits ComponentFeatureBase(Of ExtensionField, ExtensionFieldDTO)

        Public Sub New(context As TargetContext)
            MyBase.New(context)
        End Sub

        ''' <summary>
        ''' Names IsColumnReadOnly below, the private function that reports whether the column
        ''' itself is read-only.
        ''' </summary>
        <Ignore("IsColumnReadOnly", True)>
        <BooleanEditor()>
        Public Property IsReadOnly As Boolean

        <Order(1)>
        <StringEditor()>
        <Lock>
        Public Property ColumnCustomID As String

        <Order(2)>
        <StringEditor()>
        <Lock>
        Public Property ExtensionCustomID As String

        <Order(3)>
        <StringEditor()>
        <Lock>
        Public Property ColumnName As String

        <Order(4)>
        <StringEditor()>
        <Lock>
        Public Property ExtensionName As String

        Public Overrides Sub Load()
            Me.IsReadOnly = Target.IsReadOnly
            ' The field declares no ColumnName, so the inherited DefaultLabel fills this editor.
            Me.ColumnName = Target.DefaultLabel
            Me.ColumnCustomID = Target.ColumnCustomID
            Me.ExtensionName = Target.ExtensionName
            Me.ExtensionCustomID = Target.ExtensionCustomID
        End Sub

        Public Overrides Sub Save()
            Target.IsReadOnly = Me.IsReadOnly
        End Sub

        ''' <summary>
        ''' Reads the hydrated column flag, not the field's own editable IsReadOnly.
        ''' </summary>
        Private Function IsColumnReadOnly() As Boolean

            Return Target.ColumnIsReadOnly

        End Function

        Public Overrides Sub RegisterDynamics(e As RegisterDynamicsArgs(Of ExtensionField, ExtensionFieldDTO))
            MyBase.RegisterDynamics(e)

            e.RegisterServer(Function(o) o.IsReadOnly)

        End Sub

    End Class

    Public Class ExtensionField
        Inherits FormField

        'Hydratable Properties
        Public Property ColumnId As String
        ''' <summary>
        ''' Reflects the column and is kept apart from the IsReadOnly flag that the feature edits.
        ''' </summary>
        Public Property ColumnIsReadOnly As Boolean
        Public Property ColumnCustomID As String
        Public Property ExtensionCustomID As String
        Public Property ExtensionName As String
        Public Property IsReadOnly As Boolean
        Public Property InBatch As Boolean

    End Class

End Namespace
