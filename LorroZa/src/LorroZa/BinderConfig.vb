Imports System.Web.Mvc
Imports LorroZa.Client.Shared.Web
Imports LorroZa.Client.Shared.Web.Binders
Imports LorroZa.Web.Binders
Imports LorroZa.Web.Manage.Modules
Imports LorroZa.Web.UI.Canvas
Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Web.UI.FeatureSets.Mvc

Namespace LorroZa
	''' <summary>
	''' Summary description for BinderConfig.
	''' </summary>
	Public Module BinderConfig
		''' <summary>
		''' Runs once at startup. Each type can be added to ModelBinders.Binders only once, so a
		''' second call fails on the first duplicate type.
		''' </summary>
		Public Sub RegisterBinders()
			'Sets global defaults for how object are bound.
			'Note these can always be overridden in at the Action Method parameter level.
			ModelBinders.Binders.DefaultBinder = New ModelBinderV5
			'FeatureSet
			ModelBinders.Binders.Add(GetType(IArbiter), New ArbiterBinder)
			ModelBinders.Binders.Add(GetType(ArbiterAttribute), New ArbiterAttributeBinder)
			ModelBinders.Binders.Add(GetType(IFeatureSet), New IFeatureSetBinder)
			ModelBinders.Binders.Add(GetType(IFeatureGroup), New IFeatureGroupBinder)
			ModelBinders.Binders.Add(GetType(IFeature), New FeatureBinder)
			' Binder lookup matches the exact declared parameter type, so the concrete Feature
			' needs its own entry next to IFeature.
			ModelBinders.Binders.Add(GetType(Feature), New FeatureBinder)

			'Canvas
			ModelBinders.Binders.Add(GetType(Element), New ModelBinder)
			' Canvas and Manage models opt out of the custom default binder and use the plain
			' binder.
			ModelBinders.Binders.Add(GetType(Document), New ModelBinder)

			'Manage
			ModelBinders.Binders.Add(GetType(ExplorerModel.FormUIO), New ModelBinder)
            ModelBinders.Binders.Add(GetType(ExplorerModel.CanvasFormUIO), New ModelBinder)
            ModelBinders.Binders.Add(GetType(ExplorerModel.ListDataFormUIO), New ModelBinder)
			ModelBinderRegistration.Register()
		End Sub
	End Module
End Namespace
