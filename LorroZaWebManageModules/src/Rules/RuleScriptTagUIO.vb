Imports Sydatra.Services
Imports LorroZa.Services.Framework
Imports LorroZa.Services.Rules
Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Web.UI.FeatureSets.Editors

Namespace Rules

    ''' <summary>
    ''' Represents the RuleScriptTag field for update or create.
    ''' </summary>
    Public Class RuleScriptTagUIO

        ''' <summary>
        ''' Gets or sets the ID for the RuleScriptTag.
        ''' </summary>
        Public Property Id As Guid?

        ''' <summary>
        ''' Gets or sets the name of the RuleScriptTag.
        ''' </summary>
        Public Property Name As String

        ''' <summary>
        ''' Gets or sets the description
        ''' </summary>
        Public Property Description As String

        ''' <summary>
        ''' Gets or sets the color that the ui will represent the tag.
        ''' </summary>
        Public Property Color As String

    End Class

    ''' <summary>
    ''' Represents a list of RuleScriptTagUIO objects.
    ''' </summary>
    Public NotInheritable Class RuleScriptTagListUIO
        Inherits List(Of RuleScriptTagUIO)

    End Class

End Namespace
