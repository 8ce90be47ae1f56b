Imports Sydatra.Client.Extensions

Namespace Editors
    ''' <summary>
    ''' The base of the editors that edit one value of a feature (MicroEditor and its kinds).
    ''' </summary>
    Public MustInherit Class Editor
        Inherits FeatureSets.Editor
    End Class

    Public Interface IDelegateAndCall
        Inherits IDelegate
    End Interface
End Namespace

''' <summary>
''' An editor of one value of a feature: a property, or a flex value, as its details say.
''' </summary>
<AttributeUsage(AttributeTargets.Property Or AttributeTargets.Class, AllowMultiple:=False)>
Public Class MicroEditor
    Inherits Editors.Editor

    Public Property Category As String

    ''' <summary>
    ''' Ties the editor to its feature and to the value it edits: Uid is the value's camel-cased
    ''' name.
    ''' </summary>
    Public Sub Activate(feature As IFeature, details As MicroEditorDetails)
        ActivateBase(feature)
        If details.Name IsNot Nothing Then Uid = details.Name.CamelCase
    End Sub

End Class

''' <summary>
''' An editor as the assembler built it for a feature, with the group it shows in.
''' </summary>
Public Class EditorDetails

    Private _modifiers As List(Of Editors.Modifiers.EditorModifier)

    Public Sub New(feature As IFeature, editor As Editor)
        Me.Feature = feature
        Me.Editor = editor
    End Sub

    Public ReadOnly Property Feature As IFeature
    Public ReadOnly Property Editor As Editor
    Public Property GroupId As String
    Public Property UniqueId As String

    Public ReadOnly Property Modifiers As List(Of Editors.Modifiers.EditorModifier)
        Get
            If _modifiers Is Nothing Then _modifiers = GetModifiers()
            Return _modifiers
        End Get
    End Property

    Protected Overridable Function GetModifiers() As List(Of Editors.Modifiers.EditorModifier)
        Return New List(Of Editors.Modifiers.EditorModifier)
    End Function

    ''' <summary>
    ''' A unique id for the details, built on the name when there is one.
    ''' </summary>
    Protected Sub AssignUniqueId(name As String)
        UniqueId = If(String.IsNullOrEmpty(name), "editor", name) & "_" & Guid.NewGuid.ToString("N")
    End Sub

End Class

Public Class EditorDetailsCollection
    Inherits List(Of EditorDetails)

    ''' <summary>
    ''' The details whose editors meet their load conditions.
    ''' </summary>
    Public Function GetLoaded() As IList(Of EditorDetails)
        Return Me.Where(Function(d) d.Editor IsNot Nothing AndAlso d.Editor.MeetsLoadConditions).ToList()
    End Function

End Class

''' <summary>
''' The details of an editor placed on a feature's property.
''' </summary>
Public Class PropEditorDetails
    Inherits MicroEditorDetails

    Private ReadOnly _property As Reflection.PropertyInfo

    Public Sub New(feature As IFeature, editor As MicroEditor, [property] As Reflection.PropertyInfo)
        MyBase.New(feature, editor)
        _property = [property]
        Name = [property].Name
    End Sub

    Public Overrides Function GetValue() As Object
        Return _property.GetValue(Feature)
    End Function

    Public Overrides Sub SetValue(value As Object)
        _property.SetValue(Feature, value)
    End Sub

    Protected Overrides Function GetModifiers() As List(Of Editors.Modifiers.EditorModifier)
        Return _property.GetCustomAttributes(GetType(Editors.Modifiers.EditorModifier), True).Cast(Of Editors.Modifiers.EditorModifier).ToList()
    End Function

    Protected Overrides Function GetLabel() As String
        Return _property.Name
    End Function

    Protected Overrides Function GetValueType() As Type
        Return _property.PropertyType
    End Function

End Class

Namespace Editors.Modifiers

    ''' <summary>
    ''' The base of the attributes that change an editor: Activate applies the modifier, Validate
    ''' checks its value (nothing here).
    ''' </summary>
    Public MustInherit Class EditorModifier
        Inherits Attribute
        Implements IEditorModifier

        Public Sub Activate(args As EditorModifierEventArgs) Implements IEditorModifier.Activate
            Apply(args)
        End Sub

        Public Overridable Sub Apply(args As EditorModifierEventArgs)
        End Sub

        Public Overridable Sub Validate(args As EditorModifierEventArgs)
        End Sub

    End Class

    Public Class EditorModifierEventArgs
        Inherits EventArgs

        Public Sub New(modifier As EditorModifier, feature As IFeature, editor As Editor, editorProperty As MicroEditorDetails)
            Me.Modifier = modifier
            Me.Feature = feature
            Me.Editor = editor
            Me.EditorProperty = editorProperty
        End Sub

        Public ReadOnly Property Modifier As EditorModifier
        Public ReadOnly Property Feature As IFeature
        Public ReadOnly Property Editor As Editor
        Public ReadOnly Property EditorProperty As MicroEditorDetails

    End Class

End Namespace

Namespace ResourceResolvers

    ''' <summary>
    ''' The editor's label from the feature's resources (Label_name), else the value's name.
    ''' </summary>
    Public Class LabelResolver
        Inherits ResourceResolver(Of MicroEditor)

        Public Sub New(feature As IFeature, details As MicroEditorDetails)
            MyBase.New(feature, details)
        End Sub

        Public Overrides Function Resolve(editor As MicroEditor) As String
            Return GetValue(editor, "Label", EditorDetails.Name)
        End Function
    End Class

    ''' <summary>
    ''' The editor's description from the feature's resources (Description_name), else Nothing.
    ''' </summary>
    Public Class DescriptionResolver
        Inherits ResourceResolver(Of MicroEditor)

        Public Sub New(feature As IFeature, details As MicroEditorDetails)
            MyBase.New(feature, details)
        End Sub

        Public Overrides Function Resolve(editor As MicroEditor) As String
            Return GetValue(editor, "Description")
        End Function
    End Class

End Namespace

Namespace Editors.Modifiers

    ''' <summary>
    ''' Marks the property that the arbiter's error codes belong to; the feature's OnError hands
    ''' each matching error to HandleError.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Property Or AttributeTargets.Class, AllowMultiple:=True)>
    Public Class MapErrorCodes
        Inherits EditorModifier
        Implements IMapErrorCodes

        Public Sub New(ParamArray errorCodes As Integer())
            _errorCodes = errorCodes
        End Sub

        Private ReadOnly _errorCodes As Integer()

        Public ReadOnly Property ErrorCodes As Integer() Implements IMapErrorCodes.ErrorCodes
            Get
                Return _errorCodes
            End Get
        End Property

        Public Property Discriminator As Type Implements IMapErrorCodes.Discriminator

        ''' <summary>
        ''' The error's own message becomes a validation violation on the model's property.
        ''' </summary>
        Public Overridable Sub HandleError(model As Object, attribute As IMapErrorCodes, serviceError As IErrorCode, propertyName As String)
            LorroZa.Web.RuleViolationManager.ValidationViolations.Add(New LorroZa.Web.ValidationViolation(model, propertyName, serviceError.ErrorMessage))
        End Sub

    End Class

End Namespace
