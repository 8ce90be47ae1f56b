Imports Sydatra.Client
Imports Sydatra.Client.Environment
Imports System.Reflection

Namespace Binders
    ''' <summary>
    ''' Resolves, lazily, the concrete type a model should be bound as. The type name comes from a
    ''' posted request value, or defaults to the declared type's full name.
    ''' </summary>
    Public Class ModelBindingInfo
        Private Const DEFAULT_BINDING_NAME As String = "Binding"

        Private _Context As System.Web.Mvc.ModelBindingContext = Nothing

        Private _ModelType As Type = Nothing

        ''' <summary>
        ''' Nothing means not yet resolved. Once EnsureBinding sets it, it is kept for the life of
        ''' the instance.
        ''' </summary>
        Private _Binding As String = Nothing

        ''' <summary>
        ''' Only a non-Nothing lookup result is cached, so a name that fails to resolve is looked up
        ''' again on each read of BindingType.
        ''' </summary>
        Private _BindingType As Type = Nothing

        Private _BindingName As String = Nothing

        Public Sub New(context As System.Web.Mvc.ModelBindingContext, modelType As Type)
            _Context = context
            _ModelType = modelType
        End Sub

        Public Sub New(context As System.Web.Mvc.ModelBindingContext, modelType As Type, bindingName As String)
            Me.New(context, modelType)
            _BindingName = bindingName
        End Sub

        Public ReadOnly Property Binding As String
            Get
                EnsureBinding()

                Return _Binding
            End Get
        End Property

        Public ReadOnly Property BindingType As Type
            Get
                EnsureBindingType()

                Return _BindingType
            End Get
        End Property

        Private ReadOnly Property ModelType As Type
            Get
                Return _ModelType
            End Get
        End Property

        Private ReadOnly Property Context As System.Web.Mvc.ModelBindingContext
            Get
                Return _Context
            End Get
        End Property

        Private Sub EnsureBinding()
            Dim valueProviderResult As System.Web.Mvc.ValueProviderResult = Nothing

            If _Binding Is Nothing Then
                ' With model name "order" and no other binding name, the key is "order.Binding".
                valueProviderResult = Context.ValueProvider.GetValue(GetBindingKey())

                If valueProviderResult IsNot Nothing Then
                    _Binding = valueProviderResult.AttemptedValue
                Else
                    ' Without a posted value the declared type's own name is used, so binding
                    ' falls back to that type.
                    _Binding = ModelType.FullName
                End If
            End If
        End Sub

        Private Sub EnsureBindingType()
            If _BindingType Is Nothing Then
                ' Reading Binding here triggers EnsureBinding, so the name is always resolved
                ' before the type lookup.
                _BindingType = ClientEnvironment.Assemblies.GetType(Binding, False)
            End If
        End Sub

        Protected Function GetBindingKey() As String
            Return String.Format("{0}.{1}", Context.ModelName, GetBindingName())
        End Function

        Protected Function GetBindingName() As String
            ' Precedence: a name taken from an IModelBound implementation, then the name given to
            ' the constructor, then "Binding".
            Return If(GetBindingNameFromInterface(), If(_BindingName, DEFAULT_BINDING_NAME))
        End Function

        Protected Function GetBindingNameFromInterface() As String
            Dim bindingName As String = Nothing
            Dim methods As MethodInfo() = Nothing

            ' Interface types are skipped because GetInterfaceMap throws when called on an
            ' interface.
            If (Not ModelType.IsInterface AndAlso GetType(IModelBound).IsAssignableFrom(ModelType)) Then
                methods = ModelType.GetInterfaceMap(GetType(IModelBound)).TargetMethods

                ' A name is taken only when exactly one implementing method exists. With more, no
                ' name is taken and the fallbacks apply.
                If methods.Length = 1 Then
                    ' A property getter such as get_Kind gives "Kind", so the lookup key becomes,
                    ' for example, "order.Kind".
                    bindingName = methods(0).Name.Replace("get_", "")
                End If
            End If

            Return bindingName
        End Function

    End Class
End Namespace
