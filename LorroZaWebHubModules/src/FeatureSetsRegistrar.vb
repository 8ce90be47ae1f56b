' Registers the personal view feature set with the current configuration, under one "general"
' group holding the general-properties feature.
Imports LorroZa.Web.Hub.Modules.Views
Imports LorroZa.Web.UI.FeatureSets

Public Class FeatureSetsRegistrar
    Inherits FeatureSetRegistrar

    Public Overrides Sub Register()
        Configuration.Current _
            .RegisterFeatureSet(GetType(Views.PersonalViewUIO)) _
                .RegisterGroup("general", "General") _
                .RegisterFeature(GetType(ViewGeneralFeature))
        
    End Sub

End Class
