' Resolves display strings for micro editors from .NET resource files. A feature type names its
' resource class and key prefix with the ResourceAssignment attribute; a ResourceResolver
' subclass, built from a feature and editor details, forms a key from a value name and the
' editor's name, looks it up through that attribute, and falls back to a default when nothing is
' found.
Imports System.Resources

Namespace ResourceResolvers
    Public Class ResourceAssignment
        Inherits FeatureAttribute

        Public Sub New(resourceType As Type, prefix As String)
            _resourceType = resourceType
            _prefix = prefix
        End Sub
        Private _resourceType As Type = Nothing
        Private _prefix As String = Nothing
        Protected ReadOnly Property ResourceType As Type
            Get
                Return _resourceType
            End Get
        End Property
        Protected ReadOnly Property Prefix As String
            Get
                Return _prefix
            End Get
        End Property

        ''' <summary>
        ''' Joins prefix and name with an underscore, e.g. prefix "Grid" and name "Title" give key
        ''' "Grid_Title"; a blank or whitespace prefix leaves the name as the key. A Nothing
        ''' ResourceType gives Nothing, and a key absent from the resources gives Nothing from
        ''' GetString.
        ''' </summary>
        Public Overridable Function Resolve(name As String) As String
            Dim key As String = String.Empty
            Dim manager As ResourceManager = Nothing
            Dim result As String = Nothing
            If Not String.IsNullOrWhiteSpace(Me.Prefix) Then
                key = $"{Me.Prefix}_{name}"
            Else
                key = name
            End If
            If Me.ResourceType IsNot Nothing Then
                ' A new manager is made on each call, looking resources up under the resource
                ' type's full name in the assembly that declares that type.
                manager = New ResourceManager(Me.ResourceType.FullName, ResourceType.Assembly)
            End If
            If manager IsNot Nothing Then
                result = manager.GetString(key)
            End If
            Return result
        End Function
    End Class

    ''' <summary>
    ''' Provides a base class for Resource string value resolution.  
    ''' Resources are defined in a shared Resource file designated by 
    ''' the <see cref="ResourceAssignment" /> parent Feature within a
    ''' defined Namespace (Preferably styled after the Feature name 
    ''' or be sufficiently unique)
    ''' </summary>
    ''' <typeparam name="T">Type of object which this Resolver can inspect</typeparam>
    Public MustInherit Class ResourceResolver(Of T)
        Public Sub New(feature As IFeature, details As MicroEditorDetails)
            _feature = feature
            _details = details
        End Sub
        Private _feature As IFeature = Nothing
        Private _details As MicroEditorDetails = Nothing
        Protected ReadOnly Property Feature As IFeature
            Get
                Return _feature
            End Get
        End Property
        Protected ReadOnly Property EditorDetails As MicroEditorDetails
            Get
                Return _details
            End Get
        End Property
        ''' <summary>
        ''' The key is name, underscore, editor name, then prefixed: name "Label", editor "Width"
        ''' and prefix "Grid" look up "Grid_Label_Width". defaultValue is returned when the lookup
        ''' yields Nothing.
        ''' </summary>
        Protected Overridable Function GetValue(editor As T, name As String, Optional defaultValue As String = Nothing) As String
            Dim result As String = Nothing
            result = GetResource().Resolve($"{name}_{EditorDetails.Name}")
            If result Is Nothing Then result = defaultValue
            Return result
        End Function
        Protected Function GetResource() As ResourceAssignment
            Dim resourceAssignment As ResourceAssignment = Nothing
            resourceAssignment = GetAssignment(Feature)
            ' Without the attribute, a ResourceAssignment with no resource type is used, whose
            ' Resolve always returns Nothing, so GetValue falls back to its default.
            If resourceAssignment Is Nothing Then resourceAssignment = New ResourceAssignment(Nothing, String.Empty)
            Return resourceAssignment
        End Function
        Private Function HasAssignment(feature As IFeature) As Boolean
            Return feature.GetType.GetCustomAttributes(GetType(ResourceAssignment), True).Length > 0
        End Function
        Private Function GetAssignment(feature As IFeature) As ResourceAssignment
            Dim result As ResourceAssignment = Nothing
            If HasAssignment(feature) Then
                ' Inherited attributes count here; if several apply, the first returned is used.
                result = feature.GetType.GetCustomAttributes(GetType(ResourceAssignment), True)(0)
            End If
            Return result
        End Function
        Public MustOverride Function Resolve(editor As T) As String
    End Class
End Namespace
