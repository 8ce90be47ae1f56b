Imports LorroZa.Services.EntityTypes
Imports LorroZa.Web.Resources
Imports LorroZa.Web.Shared.Modules.Process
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
    <ResourceAssignment(GetType(Features), "Process")>
    Public Class ProcessGeneralFeature
        ' Inheriting from this class means that the FeatureSets framework will automatically add your actual type
        ' to the appropriate FeatureSetCollection on the context. Alternatively you can also
        ' just derive from the default Feature base class, and add this feature to a known FeatureSetCollection
        ' as needed, by interacting directly with the feature sets in a context.
        Inherits Feature(Of ProcessUIO)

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
        ''' Type is required when IsCreateRequired is True and locked when it is False. Its choices
        ''' come from the "types" list that SetInitializationData adds.
        ''' </summary>
        <Order(2)>
        <Required("IsCreateRequired", True)>
        <Lock("IsCreateRequired", False)>
        <ListEditor("types")>
        Public Property Type As Integer?

        <Order(3)>
        <TextAreaEditor(Max:=1000)>
        Public Property Description As String

        <Order(4)>
        <BooleanEditor>
        Public Property IsActive As Boolean

        'Override the Load process to get all of your data associated with the feature.
        'Within your feature you can almost always use collections of your data targets, they should contain
        ' one or more instances of your target.

        Public Overrides Sub Load()
            MyBase.Load()

            ' Load and Save must copy the same fields. A field handled in only one of them is
            ' either never shown or never stored.
            Name = Target.Name
            Type = Target.EntityTypeId
            Description = Target.Description
            IsActive = Target.IsActive
        End Sub

        'Mirror the form in the save process... but always be sure to operate on the INNER TARGET!!!
        'The arbiter uses the inner target when it fires. The 'Target' is an edit wrapper with undo/commit
        ' capabilities that you call when the user commits... not at save time. Save is called by the commit process.
        Public Overrides Sub Save()
            MyBase.Save()

            Target.Name = Name
            Target.Description = Description
            Target.IsActive = IsActive
            Target.EntityTypeId = Type
        End Sub

        ' Fill in initialization data.
        Protected Overrides Sub SetInitializationData(data As Dictionary(Of String, Object))
            MyBase.SetInitializationData(data)

            ' The key "types" must match ListEditor("types") on Type, or the Type list has no
            ' choices.
            data.Add("types", GetEntityTypeList())
        End Sub

        ' Create a list of the explorable entity types
        Private Function GetEntityTypeList() As EditorList
            Dim editorList As New EditorList()
            ' The client is cast to IEntityTypeService so the call goes through the service
            ' contract. Only explorable entity types are offered.
            Dim typeResponse = CType(New EntityTypeServiceClient(), IEntityTypeService).ListExplorable()

            If typeResponse.HasError Then
                Errors.CreateError(typeResponse.Error)
                Return editorList
            End If

            'Add 'Select...'
            editorList.Add(New EditorListItem() With {.Name = "Select...", .Value = ""})

            For Each entityType In typeResponse.Data
                ' Each item pairs the display name with the type ID. ID.Value needs every listed
                ' type to carry an ID.
                editorList.Add(New EditorListItem(entityType.Name, entityType.ID.Value))
            Next

            Return editorList
        End Function
    End Class
End Namespace
