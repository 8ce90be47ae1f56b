Imports Sydatra.Client.Extensions

''' <summary>
''' The non-generic base of every feature: one part of a target's editor, built on the target
''' context that the engine hands it. Every step does nothing here; features override them.
''' </summary>
Public MustInherit Class Feature
    Implements IFeature

    Private _context As TargetContext

    Public Sub New(parent As TargetContext)
        _context = parent
    End Sub

    Protected ReadOnly Property Context As TargetContext
        Get
            Return _context
        End Get
    End Property

    Protected ReadOnly Property Arbiter As IArbiter
        Get
            Return Context.Arbiter
        End Get
    End Property

    ''' <summary>
    ''' The values and editors that the feature registers at run time.
    ''' </summary>
    Public ReadOnly Property Flex As New Flex Implements IFeature.Flex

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
                For Each code In attr.ErrorCodes
                    Dim found = errors.GetError(code)
                    If found IsNot Nothing AndAlso Not found.Handled Then
                        attr.HandleError(Me, attr, found, [property].Name)
                        found.Handled = True
                    End If
                Next
            Next
        Next
    End Sub

    Public Overridable Sub SetInitializationData(data As Dictionary(Of String, Object)) Implements IFeature.SetInitializationData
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
