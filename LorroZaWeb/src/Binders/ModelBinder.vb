Imports System.Web

Namespace Binders
    Public Class ModelBinder
        Inherits ModelBinderBase

        ''' <summary>
        ''' Per-request slot in HttpContext.Current.Items, so CanBind and CreateModelInstance can
        ''' read what CreateModel resolved without it being passed along. Every CreateModel call in
        ''' the same request, nested ones included, replaces it.
        ''' </summary>
        Protected Property BindingInfo As ModelBindingInfo
            Get
                Return TryCast(HttpContext.Current.Items("BindingInfo"), ModelBindingInfo)
            End Get
            Set(value As ModelBindingInfo)
                ' Items.Add throws on an existing key, so the value is added on the first set and
                ' overwritten after that.
                If HttpContext.Current.Items.Contains("BindingInfo") = False Then
                    HttpContext.Current.Items.Add("BindingInfo", value)
                Else
                    HttpContext.Current.Items("BindingInfo") = value
                End If
            End Set
        End Property

        Protected Overridable Function CreateBindingInfo(context As System.Web.Mvc.ModelBindingContext, modelType As Type) As ModelBindingInfo
            Return New ModelBindingInfo(context, modelType)
        End Function

        ''' <summary>
        ''' True only when a type was resolved and it is the declared model type or derives from or
        ''' implements it. For example, a declared interface accepts any resolved class that
        ''' implements it.
        ''' </summary>
        Protected Overridable Function CanBind(modelType As Type) As Boolean
            Return BindingInfo.BindingType IsNot Nothing AndAlso modelType.IsAssignableFrom(BindingInfo.BindingType)
        End Function

        ''' <summary>
        ''' The modelType argument is not used. The instance is created from the resolved type
        ''' through its parameterless constructor.
        ''' </summary>
        Protected Overridable Function CreateModelInstance(bindingContext As System.Web.Mvc.ModelBindingContext, modelType As Type) As Object
            Return Activator.CreateInstance(BindingInfo.BindingType)
        End Function

        Protected Overrides Function CreateModel(controllerContext As System.Web.Mvc.ControllerContext, bindingContext As System.Web.Mvc.ModelBindingContext, modelType As System.Type) As Object
            Dim model As Object = Nothing

            ' Must run before CanBind and CreateModelInstance, which both read this value.
            BindingInfo = CreateBindingInfo(bindingContext, modelType)

            If CanBind(modelType) Then
                ' Replacing the metadata with the resolved type's metadata makes the base binder
                ' bind that type's properties, not only those of the declared type.
                bindingContext.ModelMetadata = System.Web.Mvc.ModelMetadataProviders.Current.GetMetadataForType(Nothing, BindingInfo.BindingType)

                model = CreateModelInstance(bindingContext, BindingInfo.BindingType)
            End If

            ' Nothing when no type was resolved or the resolved type is not assignable to the
            ' declared type.
            Return model
        End Function

    End Class
End Namespace
