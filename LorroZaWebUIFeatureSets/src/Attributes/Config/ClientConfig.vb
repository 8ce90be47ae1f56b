Imports LorroZa.Web.UI.FeatureSets.ResourceResolvers

Namespace Attributes.Config

End Namespace
