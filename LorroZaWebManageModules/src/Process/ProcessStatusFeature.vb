Imports LorroZa.Web.Resources
Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Web.UI.FeatureSets.Editors
Imports LorroZa.Web.UI.FeatureSets.Editors.Modifiers
Imports LorroZa.Web.UI.FeatureSets.ResourceResolvers

Namespace Process
    ' Define a feature type
    ' Features are a 'common' data structure that the app uses to centrally manage
    ' the possibility of multiple surface areas that can be used for setting and getting data, such as
    ' the REST api, a web service, or spring options. They are essential for controlling security against
    ' a fine grained set of operations rather than simple all-or-nothing concepts.
    ' Think of this as a strongly typed object structure for anything that needs to get and set data in the system.
    ' You must assign a resource to bind this with any labels/tooltips for field streams ... you must name the Description
    ' property identically in your resource to make this work.
    <ResourceAssignment(GetType(Features), "ProcessStatus")>
    Public Class ProcessStatusFeature
        ' Inheriting from this class means that the FeatureSets framework will automatically add your actual type
        ' to the appropriate FeatureSetCollection on the context. Alternatively you can also
        ' just derive from the default Feature base class, and add this feature to a known FeatureSetCollection
        ' as needed, by interacting directly with the feature sets in a context.
        Inherits Feature(Of Global.LorroZa.Web.Shared.Modules.Process.ProcessStatusUIO)

        ''' <summary>
        ''' The base type names the Shared ProcessStatusUIO in full because this namespace also
        ''' declares a ProcessStatusUIO.
        ''' </summary>
        Public Sub New(target As TargetContext)
            MyBase.New(target)
        End Sub

        ' Define get/set properties for your values.
        'Annotate with metadata attributes to help the framework assist you. Feature Editors are data
        ' classes that point at a data target to get and set values on individual surfaces of data.
        <Order(1)>
        <Required>
        <StringEditor(Max:=50)>
        Public Property Name As String

        ''' <summary>
        ''' CustomId is optional, unlike Name, but has the same 50-character limit.
        ''' </summary>
        <Order(2)>
        <StringEditor(Max:=50)>
        Public Property CustomId As String

        ''' <summary>
        ''' A status, unlike a stage, requires an icon, chosen with the icon editor.
        ''' </summary>
        <Order(3)>
        <Required>
        <IconEditor>
        Public Property Icon As String

        <Order(4)>
        <TextAreaEditor(Max:=1000)>
        Public Property Description As String

        'Override the Load process to get all of your data associated with the feature.
        'Within your feature you can almost always use collections of your data targets.
        Public Overrides Sub Load()
            MyBase.Load()

            ' Load and Save must cover the same four fields. The order of the assignments does not
            ' matter.
            Name = Target.Name
            Icon = Target.Icon
            CustomId = Target.CustomId
            Description = Target.Description
        End Sub

        'Mirror the form in the save process... but always be sure to operate on the INNER TARGET!!!
        'The arbiter uses the inner target when it fires. The 'Target' is an edit wrapper with undo/commit
        ' capabilities that you call when the user commits... not at save time. Save is called by the commit process.
        Public Overrides Sub Save()
            MyBase.Save()

            ' Only these four fields are written back to Target.
            Target.Name = Name
            Target.Icon = Icon
            Target.CustomId = CustomId
            Target.Description = Description
        End Sub
    End Class
End Namespace
