Imports LorroZa.Web.UI.FeatureSets

Namespace Settings
    ''' <summary>
    ''' Represents the HomePage Targets
    ''' </summary>
    Public Class HomePageEditorFeature
        Inherits SettingFeatureBase(Of HomePageSettingUIO, SettingEditor)


        ''' <summary>
        ''' The Setting Value Editor
        ''' </summary>
        Public Property Value As String

        Public Sub New(context As TargetContext)
            MyBase.New(context)
        End Sub

        ''' <summary>
        ''' Load the value
        ''' </summary>
        Public Overrides Sub Load()
            ' The base Load runs first. Value comes from StringValue, not from
            ' HomePageSettingUIO.Value.
            MyBase.Load()

            Value = Target.StringValue
        End Sub

        ''' <summary>
        ''' Save the user input data
        ''' </summary>
        Public Overrides Sub Save()
            ' Value has no AllowHtml attribute, unlike the email editor, so MVC request validation
            ' applies to it.
            Target.StringValue = Value
        End Sub
    End Class
End Namespace
