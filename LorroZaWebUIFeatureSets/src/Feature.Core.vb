Imports Sydatra.Client.Extensions

''' <summary>
''' The non-generic base of every feature: one part of a target's editor, built on the target
''' context that the engine hands it. Every step does nothing here; features override them.
''' </summary>
Public MustInherit Class Feature
    Implements IFeature, IValidatable
    Implements LorroZa.Web.Binders.IModelBound

    Private _context As TargetContext

    Public Sub New(parent As TargetContext)
        _context = parent
    End Sub

    Protected ReadOnly Property Context As TargetContext
        Get
            Return _context
        End Get
    End Property

    Protected ReadOnly Property FeatureSet As IFeatureSet
        Get
            Return Context.FeatureSet
        End Get
    End Property

    Protected ReadOnly Property Arbiter As IArbiter
        Get
            Return Context.Arbiter
        End Get
    End Property

    ''' <summary>
    ''' The arbiter's output, which goes to the client with the target.
    ''' </summary>
    Protected ReadOnly Property Output As OutputCollection
        Get
            Return Context.Arbiter.Output
        End Get
    End Property

    ''' <summary>
    ''' The feature's own type, posted back with its values so that the binder rebuilds the same class.
    ''' </summary>
    Public ReadOnly Property Binding As String Implements LorroZa.Web.Binders.IModelBound.Binding
        Get
            Return Me.GetType.FullName
        End Get
    End Property

    ''' <summary>
    ''' The values and editors that the feature registers at run time.
    ''' </summary>
    Public ReadOnly Property Flex As New Flex Implements IFeature.Flex

    ''' <summary>
    ''' The warnings and errors that the feature finds in its values.
    ''' </summary>
    Protected ReadOnly Property Errors As FeatureErrors
        Get
            Return New FeatureErrors(Me)
        End Get
    End Property

    Public Overridable Sub Load() Implements IFeature.Load
    End Sub

    Public Overridable Sub Save() Implements IFeature.Save
    End Sub

    Public Overridable Sub Commit() Implements IFeature.Commit
    End Sub

    Public Overridable Sub Unload() Implements IFeature.Unload
    End Sub

    Public Sub RegisterFlexHandlers() Implements IFeature.RegisterFlexHandlers
        OnRegisterFlexHandlers(New RegisterFlexHandlerArgs(Me))
    End Sub

    Public Overridable Sub OnRegisterFlexHandlers(e As RegisterFlexHandlerArgs)
    End Sub

    ''' <summary>
    ''' Each unhandled error whose code a property maps with MapErrorCodes goes to that attribute's
    ''' HandleError, and is marked handled.
    ''' </summary>
    Public Overridable Sub OnError(errors As IErrorCodeCollection) Implements IFeature.OnError
        For Each [property] In Me.GetType.GetProperties()
            For Each attr As Editors.Modifiers.MapErrorCodes In [property].GetCustomAttributes(GetType(Editors.Modifiers.MapErrorCodes), True)
                HandleErrors(errors, attr, [property].Name)
            Next
        Next
        ' Codes mapped on the feature itself belong to no one property.
        For Each attr As Editors.Modifiers.MapErrorCodes In Me.GetType.GetCustomAttributes(GetType(Editors.Modifiers.MapErrorCodes), True)
            HandleErrors(errors, attr, Nothing)
        Next
    End Sub

    Private Sub HandleErrors(errors As IErrorCodeCollection, attr As Editors.Modifiers.MapErrorCodes, propertyName As String)
        For Each code In attr.ErrorCodes
            Dim found = errors.GetError(code)
            If found IsNot Nothing AndAlso Not found.Handled Then
                attr.HandleError(Me, attr, found, propertyName)
                found.Handled = True
            End If
        Next
    End Sub

    Protected Overridable Sub SetInitializationData(data As Dictionary(Of String, Object)) Implements IFeature.SetInitializationData
    End Sub

    ''' <summary>
    ''' Checks the feature's values when the engine runs with validation; nothing here.
    ''' </summary>
    Public Overridable Sub Validate() Implements IValidatable.Validate
    End Sub

    Public Overridable Function GetResultData() As Dictionary(Of String, Object) Implements IFeature.GetResultData
        Return New Dictionary(Of String, Object)
    End Function

    Public Overridable Function MeetsLoadConditions() As Boolean Implements IFeature.MeetsLoadConditions
        Return True
    End Function

    Public Overridable Function RequiresClean() As Boolean Implements IFeature.RequiresClean
        Return False
    End Function

    ''' <summary>
    ''' The feature's camel-cased name, followed by the property's when one is given.
    ''' </summary>
    Public Function GetFeaturePath(Optional propertyName As String = Nothing) As String Implements IFeature.GetFeaturePath
        Dim path = Me.GetType.Name.CamelCase
        If Not String.IsNullOrEmpty(propertyName) Then path &= "." & propertyName.CamelCase
        Return path
    End Function

    Protected Function IsCreateRequired() As Boolean
        Return Context.Arbiter.IsCreateRequired
    End Function

End Class

''' <summary>
''' Records what a feature finds wrong as validation violations of the current request, on the
''' feature and the named property (none when no key is given).
''' </summary>
Public Class FeatureErrors

    Private ReadOnly _feature As IFeature

    Public Sub New(feature As IFeature)
        _feature = feature
    End Sub

    Public Sub AddWarning(key As String, message As String, tags As IDictionary(Of String, Object))
        Dim violation As New LorroZa.Web.ValidationViolation(_feature, key, message)
        If tags IsNot Nothing Then
            For Each tag In tags
                violation.Tags(tag.Key) = tag.Value
            Next
        End If
        LorroZa.Web.RuleViolationManager.ValidationViolations.Add(violation)
    End Sub

    Public Sub AddWarning(message As String, tags As IDictionary(Of String, Object))
        AddWarning(String.Empty, message, tags)
    End Sub

    Public Sub CreateError(key As String, message As String)
        AddWarning(key, message, Nothing)
    End Sub

    Public Sub CreateError(serviceError As Sydatra.Services.ServiceError)
        AddWarning(String.Empty, serviceError.Message, serviceError.Tags)
    End Sub

End Class
