' Edits the licensing settings. Attributes on each property choose the editor, display order,
' required check and error-code mapping. Load copies the five values from the target into the
' feature, and Save copies them back in the same order. HasNotifyOnError is named by an Ignore
' attribute and reads the target's notification recipient.
Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Web.UI.FeatureSets.Editors
Imports LorroZa.Web.UI.FeatureSets.Editors.Modifiers
Imports LorroZa.Web.UI.FeatureSets.ResourceResolvers

Namespace Licensing

    <ResourceAssignment(GetType(LorroZa.Web.Resources.Features), "Licensing")>
    Public Class LicensingSettingsFeature
        Inherits Feature(Of LicensingSettingsUIO)

        Public Sub New(parent As TargetContext)
            MyBase.New(parent)

            ' Enabled defaults to True at construction, and Load then overwrites it with the
            ' stored value.
            Me.Enabled = True
        End Sub

        <Order(1),
         BooleanEditor()>
        Public Property Enabled As Boolean

        <Order(2),
         Required,
         MapErrorCodes(2),
         StringEditor()>
        Public Property ServerURL As String

        <Order(3),
         Required,
         MapErrorCodes(1),
         IntegerEditor()>
        Public Property Interval As Integer

        ''' <summary>
        ''' Order values 1 and 2 appear again here after ServerURL and Interval already used them.
        ''' </summary>
        <Order(1),
         OnChangePostback(False),
         MapErrorCodes(4),
         IdentitySelectionEditor()>
        Public Property NotifyOnError As String

        ''' <summary>
        ''' The string "HasNotifyOnError" names the method below, so renaming that method requires
        ''' updating this string too.
        ''' </summary>
        <Order(2),
         Required,
         Ignore("HasNotifyOnError", False),
         MapErrorCodes(3),
         IntegerEditor()>
        Public Property NotifyInterval As Integer

        Public Overrides Sub Load()
            Me.Enabled = Me.Target.Enabled
            Me.ServerURL = Me.Target.ServerURL
            Me.Interval = Me.Target.Interval
            Me.NotifyInterval = Me.Target.NotifyInterval
            Me.NotifyOnError = Me.Target.NotifyOnError
        End Sub

        ''' <summary>
        ''' Mirrors Load field by field, so any new setting must be added to both methods or it will
        ''' not round-trip.
        ''' </summary>
        Public Overrides Sub Save()
            Me.Target.Enabled = Me.Enabled
            Me.Target.ServerURL = Me.ServerURL
            Me.Target.Interval = Me.Interval
            Me.Target.NotifyInterval = Me.NotifyInterval
            Me.Target.NotifyOnError = Me.NotifyOnError
        End Sub

        ''' <summary>
        ''' Reads Target, not this feature's NotifyOnError property, so it reflects the last value
        ''' copied into the target rather than an unsaved edit.
        ''' </summary>
        Public Function HasNotifyOnError() As Boolean
            Return Not String.IsNullOrWhiteSpace(Me.Target.NotifyOnError)
        End Function

    End Class

End Namespace
