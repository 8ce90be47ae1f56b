Imports Sydatra.Services
Imports Ar = LorroZa.Web.Resources
Imports LorroZa.Services.Rules
Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Web.UI.FeatureSets.Editors
Imports LorroZa.Web.UI.FeatureSets.Editors.Modifiers
Imports LorroZa.Web.UI.FeatureSets.ResourceResolvers
Imports System.Collections.Generic

Namespace Rules

    ''' <summary>
    ''' Represents the Rule properties on the Edit RuleScript page.
    ''' </summary>
    <ResourceAssignment(GetType(Ar.Features), "RuleScript")>
    Public Class RuleScriptGeneralFeature
        Inherits Feature(Of RuleScriptUIO)

        ''' <summary>
        ''' Gets or sets the RuleScript's ID.
        ''' </summary>
        Public Property Id As Guid?

        ''' <summary>
        ''' Gets or sets the RuleScript's name.
        ''' </summary>
        <Order(1)>
        <Lock("IsBuiltIn", True)>
        <Required>
        <StringEditor(Max:=50)>
        <MapErrorCodes(11, 12)>
        Public Property Name As String

        ''' <summary>
        ''' Gets or sets the RuleScript's category.
        ''' </summary>
        <Order(2)>
        <Lock("IsBuiltIn", True)>
        <StringEditor(Max:=50)>
        <MapErrorCodes(8)>
        Public Property Category As String

        ''' <summary>
        ''' Gets or sets the RuleScript's description.
        ''' </summary>
        <Order(3)>
        <Lock("IsBuiltIn", True)>
        <TextAreaEditor(Max:=1000)>
        Public Property Description As String

        ''' <summary>
        ''' Gets or set the RuleScript's creator.
        ''' </summary>
        <Order(1)>
        <Lock>
        <Ignore("IsCreate", True)>
        <StringEditor>
        Public Property CreatedBy As String

        ''' <summary>
        ''' Gets or set the RuleScript's created date.
        ''' </summary>
        <Order(2)>
        <Lock>
        <Ignore("IsCreate", True)>
        <StringEditor>
        Public Property CreatedDate As String

        ''' <summary>
        ''' Gets or set the RuleScript's changed by date.
        ''' </summary>
        <Order(3)>
        <Lock>
        <Ignore("IsCreate", True)>
        <StringEditor>
        Public Property ChangedBy As String


        ''' <summary>
        ''' Gets or sets the RuleScript's changed date.
        ''' </summary>
        <Order(4)>
        <Lock>
        <Ignore("IsCreate", True)>
        <StringEditor>
        Public Property ChangedDate As String

        ''' <summary>
        ''' The context is handed to the base Feature, which supplies Target and Context to the
        ''' members below.
        ''' </summary>
        Public Sub New(parent As TargetContext)
            MyBase.New(parent)
        End Sub

        ''' <summary>
        ''' Returns the ResultData dictionary, containing the RuleScript's Id.
        ''' </summary>
        ''' <returns>Dictionary containing the Id.</returns>
        Public Overrides Function GetResultData() As Dictionary(Of String, Object)
            Dim result As New Dictionary(Of String, Object)

            ' The Id is boxed into Object, so callers reading "id" must cast it back to the type
            ' of the target's Id.
            result.Add("id", Target.Id)

            Return result
        End Function

        ''' <summary>
        ''' Performs the logic to load the RuleScript.
        ''' </summary>
        Public Overrides Sub Load()
            ' Load copies the audit fields as well as the editable ones. Save writes back only
            ' Name, Category and Description, so the audit values are for display only.
            Dim uio As RuleScriptUIO = Target

            ChangedBy = uio.ChangedBy
            ' No format is passed, so dates are shown in the current culture's general pattern,
            ' and a missing date is shown as an empty string.
            ChangedDate = DateToString(uio.ChangedDate)
            CreatedBy = uio.CreatedBy
            CreatedDate = DateToString(uio.CreatedDate)
            Id = uio.Id
            Name = uio.Name
            Description = uio.Description
            Category = uio.Category

            uio = Nothing
        End Sub

        ''' <summary>
        ''' Performs the logic to update and save the RuleScript.
        ''' </summary>
        Public Overrides Sub Save()

            ' Id and the audit fields are never written back, even though Load filled them.
            Dim uio As RuleScriptUIO = Target

            uio.Name = Name
            uio.Category = Category
            uio.Description = Description
        End Sub

        ''' <summary>
        ''' Determines if the Rule is built-in.
        ''' </summary>
        ''' <returns>True if built-in, else false.</returns>
        Public Function IsBuiltIn() As Boolean
            ' This name matches the string in the Lock("IsBuiltIn", True) attributes on Name,
            ' Category and Description. Renaming it means updating those attributes too.
            Return Target.IsBuiltIn
        End Function

        ''' <summary>
        ''' Determines if it is an Create or Update.
        ''' </summary>
        ''' <returns>True if Create, else false.</returns>
        Public Function IsCreate() As Boolean
            ' This name matches the string in the Ignore("IsCreate", True) attributes on the audit
            ' fields. The answer comes from the arbiter, not from this feature.
            Return Context.Arbiter.IsCreateRequired()
        End Function

        ''' <summary>
        ''' Formats a date value into a string.
        ''' </summary>
        ''' <param name="value">The date value.</param>
        ''' <param name="format">The date format.</param>
        ''' <returns>A string.</returns>
        Private Function DateToString(ByVal value As DateTime?, Optional ByVal format As String = Nothing) As String

            Dim result As String = ""

            ' A date with no value returns an empty string instead of throwing.
            If (value.HasValue) Then
                If (format IsNot Nothing) Then
                    result = value.Value.ToString(format)
                Else
                    ' DateTime.ToString() with no argument uses the "G" pattern: the current
                    ' culture's short date followed by its long time.
                    result = value.Value.ToString
                End If
            End If

            Return result
        End Function
    End Class
End Namespace
