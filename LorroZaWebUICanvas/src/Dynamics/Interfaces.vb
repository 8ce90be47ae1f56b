' Contracts for declaring which component properties are dynamic. A registration argument receives
' lambda expressions that select a property on the component (client side) and, in the two-type
' form, on its DTO (server side). A feature exposes its DynamicPropertyList through Init, Load and
' Save steps. The generic feature interfaces add a RegisterDynamics method for each argument form.
Imports LorroZa.Services.Canvas
Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Web.UI.FeatureSets.ResourceResolvers
Imports System.Linq.Expressions

Namespace Dynamics

    Public Interface IRegisterDynamicsArgs(Of Tuio As Component)
        ''' <summary>
        ''' Takes an expression tree rather than a delegate, so the receiver can inspect the
        ''' selected member, for example o =&gt; o.X.
        ''' </summary>
        Sub RegisterClient(Of TPropertyType)(clientMap As Expression(Of Func(Of Tuio, TPropertyType)))
    End Interface

    Public Interface IRegisterDynamicsArgs(Of Tuio As Component, Tdto As ComponentDTO)
        Sub RegisterClient(Of TPropertyType)(clientMap As Expression(Of Func(Of Tuio, TPropertyType)))
        Sub RegisterServer(Of TPropertyType)(serverMap As Expression(Of Func(Of Tdto, TPropertyType)))
    End Interface


    Public Interface IDynamicFeature
        ReadOnly Property Dynamics As DynamicPropertyList
        Sub InitDynamics()
        Sub LoadDynamics()
        Sub SaveDynamics()

    End Interface

    Public Interface IDynamicFeature(Of Tuio As Component)
        Inherits IDynamicFeature
        Sub RegisterDynamics(e As RegisterDynamicsArgs(Of Tuio))
    End Interface

    Public Interface IDynamicFeature(Of Tuio As Component, Tdto As ComponentDTO)
        Inherits IDynamicFeature(Of Tuio)
        ''' <summary>
        ''' Declared Overloads, so it sits beside the inherited single-type RegisterDynamics instead
        ''' of hiding it.
        ''' </summary>
        Overloads Sub RegisterDynamics(e As RegisterDynamicsArgs(Of Tuio, Tdto))

    End Interface
End Namespace
