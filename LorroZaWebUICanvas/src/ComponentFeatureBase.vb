' Base feature classes that attach dynamic properties to a component target. The feature keeps its
' own working DynamicPropertyList: InitDynamics runs the registration hooks to fill it,
' LoadDynamics overwrites the data type of each saved target definition with that of the matching
' feature entry, and SaveDynamics writes valid feature entries back to the target and drops
' invalid ones. The two-type variant runs a DTO-typed registration hook after the base hook.
Imports LorroZa.Services.Canvas
Imports LorroZa.Web.UI.Canvas.Dynamics

Public Class ComponentFeatureBase(Of Tuio As Component)
    Inherits LorroZa.Web.UI.FeatureSets.Feature(Of Tuio)
    Implements IDynamicFeature(Of Tuio)

    Private _Dynamics As New DynamicPropertyList()
    Public ReadOnly Property Dynamics As DynamicPropertyList Implements IDynamicFeature(Of Tuio).Dynamics
        Get
            Return _Dynamics
        End Get
    End Property

    Public Sub New(context As FeatureSets.TargetContext)
        MyBase.New(context)  
    End Sub

    Public Sub InitDynamics() Implements IDynamicFeature(Of Tuio).InitDynamics 
        ' Virtual dispatch lets subclass overrides of RegisterDynamics add entries, passing this
        ' feature and its target.
        RegisterDynamics(New RegisterDynamicsArgs(Of Tuio)(Me, Target))
    End Sub

    Public Overridable Sub LoadDynamics() Implements IDynamicFeature(Of Tuio).LoadDynamics
        ' Initialize dynamic properties to saved values based on clientPath, if any
        For Each def In Target.Dynamics
            Dim src = DynamicsUtil.ResolveProperty(Dynamics, def)
            If src IsNot Nothing Then
                def.DataType = src.DataType
            End If
        Next
    End Sub

    Public Overridable Sub SaveDynamics() Implements IDynamicFeature(Of Tuio).SaveDynamics
        For Each src In Dynamics
            Dim def = DynamicsUtil.ResolveProperty(Target.Dynamics, src)
            ' Only entries that are both valid and set are persisted.
            If src.IsValidAndSet() Then
                If def IsNot Nothing Then
                    def.ClientPath = src.ClientPath
                    def.DataType = src.DataType
                    def.ServerPath = src.ServerPath
                    def.VariableId = src.VariableId
                Else
                    ' No saved definition matched, so the entry itself is added to the target.
                    Target.Dynamics.Add(src)
                End If
            Else
                ' An invalid or unset entry removes its matching saved definition, so clearing an
                ' entry clears it on save.
                Target.Dynamics.Remove(def)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Empty hook; subclasses override it to add entries.
    ''' </summary>
    Public Overridable Sub RegisterDynamics(e As RegisterDynamicsArgs(Of Tuio)) Implements IDynamicFeature(Of Tuio).RegisterDynamics
    End Sub
End Class

Public Class ComponentFeatureBase(Of Tuio As Component, Tdto As ComponentDTO)
    Inherits ComponentFeatureBase(Of Tuio)
    Implements IDynamicFeature(Of Tuio, Tdto)

    Public Sub New(context As FeatureSets.TargetContext)
        MyBase.New(context)
    End Sub

    ''' <summary>
    ''' Hides rather than overrides the base method, so a call through the one-type interface or a
    ''' base-typed reference runs only the first registration pass.
    ''' </summary>
    Public Overloads Sub InitDynamics() Implements IDynamicFeature(Of Tuio, Tdto).InitDynamics
        MyBase.InitDynamics()
        RegisterDynamics(New RegisterDynamicsArgs(Of Tuio, Tdto)(Me, Target))
    End Sub

    ''' <summary>
    ''' Sealed so subclasses of the DTO variant register through the DTO-typed overload instead.
    ''' </summary>
    Public NotOverridable Overloads Overrides Sub RegisterDynamics(e As RegisterDynamicsArgs(Of Tuio)) 
        MyBase.RegisterDynamics(e)
    End Sub

    Public Overridable Overloads Sub RegisterDynamics(e As RegisterDynamicsArgs(Of Tuio, Tdto)) Implements IDynamicFeature(Of Tuio, Tdto).RegisterDynamics
        MyBase.RegisterDynamics(e)
    End Sub
End Class
