Imports System.Linq.Expressions
Imports LorroZa.Services.Canvas
Imports LorroZa.Web.UI.Canvas.Dynamics
Imports Sydatra.Client.Extensions

''' <summary>
''' Binds a property of a component to a canvas variable: ClientPath names the property for the
''' browser, ServerPath names the DTO's property for the server, DataType is the property's type.
''' </summary>
Public Class DynamicProperty
    Public Property VariableId As Guid
    Public Property ClientPath As String
    Public Property ServerPath As String
    Public Property DataType As String

    ''' <summary>
    ''' Bound to a variable, on the client or on the server.
    ''' </summary>
    Public Function IsValidAndSet() As Boolean
        Return VariableId <> Guid.Empty AndAlso (Not String.IsNullOrEmpty(ClientPath) OrElse Not String.IsNullOrEmpty(ServerPath))
    End Function
End Class

Public Class DynamicPropertyList
    Inherits List(Of DynamicProperty)
End Class

Public NotInheritable Class DynamicsUtil

    Private Sub New()
    End Sub

    ''' <summary>
    ''' The entry of the list bound to the same path as the given one (client path, else server
    ''' path, case ignored); Nothing when there is none.
    ''' </summary>
    Public Shared Function ResolveProperty(list As IEnumerable(Of DynamicProperty), [property] As DynamicProperty) As DynamicProperty
        If list Is Nothing OrElse [property] Is Nothing Then Return Nothing
        Return list.FirstOrDefault(Function(d) If(Not String.IsNullOrEmpty([property].ClientPath),
                                                    String.Equals(d.ClientPath, [property].ClientPath, StringComparison.OrdinalIgnoreCase),
                                                    Not String.IsNullOrEmpty([property].ServerPath) AndAlso String.Equals(d.ServerPath, [property].ServerPath, StringComparison.OrdinalIgnoreCase)))
    End Function

    ''' <summary>
    ''' The camel-cased dotted path of a member expression: o => o.Header.Title gives header.title.
    ''' </summary>
    Friend Shared Function GetPath(body As Expression) As String
        Dim names As New List(Of String)
        Dim member = TryCast(If(TypeOf body Is UnaryExpression, DirectCast(body, UnaryExpression).Operand, body), MemberExpression)
        While member IsNot Nothing
            names.Insert(0, member.Member.Name.CamelCase)
            member = TryCast(member.Expression, MemberExpression)
        End While
        Return String.Join(".", names)
    End Function

End Class

''' <summary>
''' Handed to a feature's RegisterDynamics: each registration adds to the feature's Dynamics a
''' property of the component (client) that a canvas variable may bind.
''' </summary>
Public Class RegisterDynamicsArgs(Of Tuio As Component)
    Implements IRegisterDynamicsArgs(Of Tuio)

    Public Sub New(feature As IDynamicFeature, target As Tuio)
        Me.Feature = feature
        Me.Target = target
    End Sub

    Public ReadOnly Property Feature As IDynamicFeature
    Public ReadOnly Property Target As Tuio

    Public Sub RegisterClient(Of TPropertyType)(clientMap As Expression(Of Func(Of Tuio, TPropertyType))) Implements IRegisterDynamicsArgs(Of Tuio).RegisterClient
        Register(New DynamicProperty With {.ClientPath = DynamicsUtil.GetPath(clientMap.Body), .DataType = GetType(TPropertyType).FullName})
    End Sub

    Protected Sub Register([property] As DynamicProperty)
        If DynamicsUtil.ResolveProperty(Feature.Dynamics, [property]) Is Nothing Then Feature.Dynamics.Add([property])
    End Sub

End Class

''' <summary>
''' Also registers properties of the component's DTO, bound on the server.
''' </summary>
Public Class RegisterDynamicsArgs(Of Tuio As Component, Tdto As ComponentDTO)
    Inherits RegisterDynamicsArgs(Of Tuio)
    Implements IRegisterDynamicsArgs(Of Tuio, Tdto)

    Public Sub New(feature As IDynamicFeature, target As Tuio)
        MyBase.New(feature, target)
    End Sub

    Public Overloads Sub RegisterClient(Of TPropertyType)(clientMap As Expression(Of Func(Of Tuio, TPropertyType))) Implements IRegisterDynamicsArgs(Of Tuio, Tdto).RegisterClient
        MyBase.RegisterClient(clientMap)
    End Sub

    Public Sub RegisterServer(Of TPropertyType)(serverMap As Expression(Of Func(Of Tdto, TPropertyType))) Implements IRegisterDynamicsArgs(Of Tuio, Tdto).RegisterServer
        Register(New DynamicProperty With {.ServerPath = DynamicsUtil.GetPath(serverMap.Body), .DataType = GetType(TPropertyType).FullName})
    End Sub

End Class
