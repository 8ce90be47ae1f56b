Imports Sydatra.Client.Environment
Imports Sydatra.Client.Serialization

''' <summary>
''' The non-generic base of every arbiter: it holds the target that a feature set edits, under the
''' type named by TargetType, and the steps (Load, Save, Commit, Create, Complete) that the engine
''' runs on it. The base steps do nothing; arbiters override them.
''' </summary>
Public MustInherit Class Arbiter
    Implements IArbiter

    Private _pristineTarget As Object

    Protected Sub New()
    End Sub

    Protected Sub New(targetType As Type)
        Me.TargetType = targetType.FullName
    End Sub

    <Newtonsoft.Json.JsonIgnore>
    Public Property InnerTarget As Object

    Public Property Target As Object Implements IArbiter.Target
        Get
            Return InnerTarget
        End Get
        Set(value As Object)
            InnerTarget = value
        End Set
    End Property

    ''' <summary>
    ''' A copy of the target as it stood when it was loaded.
    ''' </summary>
    <Newtonsoft.Json.JsonIgnore>
    Public ReadOnly Property PristineTarget As Object Implements IArbiter.PristineTarget
        Get
            Return _pristineTarget
        End Get
    End Property

    Public Property TargetType As String Implements IArbiter.TargetType

    ''' <summary>
    ''' The arbiter's own type, so that a posted arbiter is rebuilt as the same class.
    ''' </summary>
    Public ReadOnly Property Type As String Implements IArbiter.Type
        Get
            Return Me.GetType.FullName
        End Get
    End Property

    Public ReadOnly Property Properties As New ArbiterProperties Implements IArbiter.Properties
    Public ReadOnly Property Output As New OutputCollection Implements IArbiter.Output
    Public ReadOnly Property Attributes As New ArbiterAttributes Implements IArbiter.Attributes

    <Newtonsoft.Json.JsonIgnore>
    Public ReadOnly Property Errors As New ErrorCodeCollection Implements IArbiter.Errors

    Public Overridable Sub Load() Implements IArbiter.Load
    End Sub

    ''' <summary>
    ''' Keeps a copy of the loaded target as PristineTarget.
    ''' </summary>
    Public Overridable Sub Loaded() Implements IArbiter.Loaded
        If Target IsNot Nothing Then
            _pristineTarget = JsonNet.Decode(JsonNet.Encode(Target), Target.GetType)
        End If
    End Sub

    Public Overridable Sub Save() Implements IArbiter.Save
    End Sub

    Public Overridable Sub Commit() Implements IArbiter.Commit
    End Sub

    Public Overridable Sub Create() Implements IArbiter.Create
    End Sub

    Public Overridable Sub Complete() Implements IArbiter.Complete
    End Sub

    Public Function GetTargetType() As Type Implements IArbiter.GetTargetType
        Return ClientEnvironment.Assemblies.GetType(TargetType, False)
    End Function

    Public Overridable Function IsCreateRequired() As Boolean Implements IArbiter.IsCreateRequired
        Return False
    End Function

End Class

''' <summary>
''' The serializable attributes of an arbiter, by name.
''' </summary>
Public Class ArbiterAttributes : Inherits Dictionary(Of String, ArbiterAttribute)
    Public Sub New()
        MyBase.New(StringComparer.CurrentCultureIgnoreCase)
    End Sub

    ''' <summary>
    ''' The value of the named attribute as T; the default of T when there is none.
    ''' </summary>
    Public Function GetValue(Of T)(key As String) As T
        Dim attribute As ArbiterAttribute = Nothing
        If TryGetValue(key, attribute) AndAlso attribute IsNot Nothing Then Return attribute.GetValue(Of T)()
        Return Nothing
    End Function
End Class

''' <summary>
''' Finds the transformer that turns an attribute's value type into the requested type: a
''' transformer declared for both types first, else one declared for the source type alone.
''' </summary>
Public NotInheritable Class ArbiterAttributeTransformers

    Private Sub New()
    End Sub

    Public Shared Function GetInstance(sourceType As Type, destinationType As Type) As IArbiterAttributeTransformer
        Dim sourceOnly As Type = Nothing
        For Each candidate In ClientEnvironment.Assemblies.GetTypes(Of IArbiterAttributeTransformer)()
            If candidate.IsAbstract OrElse candidate.IsInterface OrElse candidate.ContainsGenericParameters Then Continue For
            Dim base = candidate.BaseType
            While base IsNot Nothing
                If base.IsGenericType Then
                    Dim definition = base.GetGenericTypeDefinition
                    Dim args = base.GetGenericArguments
                    If definition Is GetType(ArbiterAttributeTransformer(Of ,)) AndAlso args(0) Is sourceType AndAlso args(1) Is destinationType Then
                        Return DirectCast(Activator.CreateInstance(candidate), IArbiterAttributeTransformer)
                    End If
                    If definition Is GetType(ArbiterAttributeTransformer(Of )) AndAlso args(0) Is sourceType AndAlso sourceOnly Is Nothing Then
                        sourceOnly = candidate
                    End If
                End If
                base = base.BaseType
            End While
        Next
        If sourceOnly IsNot Nothing Then Return DirectCast(Activator.CreateInstance(sourceOnly), IArbiterAttributeTransformer)
        Return Nothing
    End Function

End Class
