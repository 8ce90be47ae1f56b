' While features are processed, calls Validate on each feature that implements IValidatable. It
' runs only when features are not yet loaded and validation was requested.
Imports LorroZa.Web.UI.FeatureSets.Engine

Namespace Modules
Public Class ValidateFeaturesModule
	Inherits FeatureSetModule

	Public Sub New()
	End Sub

	Public Overrides Sub OnProcessFeature(args As FeatureEventArgs)

		MyBase.OnProcessFeature(args)
		If TypeOf (args.Feature) Is IValidatable Then
			DirectCast(args.Feature, IValidatable).Validate()
		End If

	End Sub

	Public Overrides Function AllowModuleExecution(args As FeatureSetEngineEventArgs) As Boolean
		Return Not args.FeaturesLoaded And args.ShouldValidate
	End Function

End Class
End Namespace
