' Registers two feature sets, one for EntityDialogUIO and one for Files.FilePropertiesDialogUIO.
' Each set is split into groups, and every group pairs a key, a caption and an assembler with
' exactly one feature type.
Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Web.Hub.Entities


Public Class FeaturesMapping
	Inherits FeatureSetRegistrar

	Public Overrides Sub Register()


		Dim entity = Configuration.Current.RegisterFeatureSet(GetType(EntityDialogUIO))
		entity.RegisterGroup(
			"general", "General", New MacroEditorAssembler).RegisterFeature(Of CanvasFeature)()

		entity.RegisterGroup(
			"security", "Security", New MacroEditorAssembler).RegisterFeature(Of AccessControlFeature)()

		' Only the settings groups, in both sets, use MicroEditorAssembler; every other group uses
		' MacroEditorAssembler.
		entity.RegisterGroup(
			"settings", "Settings", New MicroEditorAssembler).RegisterFeature(Of SettingsFeature)()


		entity.RegisterGroup(
			"tags", "Tags", New MacroEditorAssembler).RegisterFeature(Of TagsFeature)()


		' The file set reuses the general and settings keys, but binds them to the Files variants
		' of the canvas and settings features.
		Dim fileProperties = Configuration.Current.RegisterFeatureSet(GetType(Files.FilePropertiesDialogUIO))
		fileProperties.RegisterGroup(
			"general", "General", New MacroEditorAssembler).RegisterFeature(Of Files.FilePropertiesCanvasFeature)()

		fileProperties.RegisterGroup(
			"settings", "Settings", New MicroEditorAssembler).RegisterFeature(Of Files.FilePropertiesSettingsFeature)()

	End Sub
End Class
