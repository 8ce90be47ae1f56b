' Edits a setting that holds markup as a plain string, copied unchanged between the stored value
' and Value.
Imports System.Web.Mvc
Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Web.UI.FeatureSets.Editors

Namespace Settings
  
  Public Class MarkupEditorFeature
      Inherits SettingFeatureBase(Of MarkupSettingUIO, SettingEditor)

    Public Sub New(context As TargetContext)
      MyBase.New(context)
    End Sub

    ''' <summary>
    ''' AllowHtml lets MVC model binding accept HTML in this property without request validation
    ''' rejecting it.
    ''' </summary>
    <AllowHtml()>
    Public Property Value As String

    Public Overrides Sub Load()
      MyBase.Load()
     
      Value = Target.StringValue
    End Sub

    Public Overrides Sub Save()
      Target.StringValue = Value
    End Sub
  End Class
End Namespace
