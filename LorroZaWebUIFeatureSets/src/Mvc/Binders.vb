Imports System.ComponentModel
Imports System.Web.Mvc

Namespace Mvc

    ''' <summary>
    ''' Binds a posted arbiter as the class that its Type names, with its ID, properties and
    ''' attributes. The target is not bound: the engine loads it again and the posted features
    ''' write into it.
    ''' </summary>
    Public Class ArbiterBinder
        Inherits LorroZa.Web.Binders.ModelBinder

        Protected Overrides Function CreateBindingInfo(context As ModelBindingContext, modelType As Type) As LorroZa.Web.Binders.ModelBindingInfo
            Return New LorroZa.Web.Binders.ModelBindingInfo(context, modelType, "Type")
        End Function

        Protected Overrides Sub BindProperty(controllerContext As ControllerContext, bindingContext As ModelBindingContext, propertyDescriptor As PropertyDescriptor)
            Select Case propertyDescriptor.Name
                Case "Target", "InnerTarget", "PristineTarget"
                Case Else
                    MyBase.BindProperty(controllerContext, bindingContext, propertyDescriptor)
            End Select
        End Sub

    End Class

    ''' <summary>
    ''' Binds a posted arbiter attribute: its Value as the type that its ValueType names.
    ''' </summary>
    Public Class ArbiterAttributeBinder
        Implements IModelBinder

        Public Function BindModel(controllerContext As ControllerContext, bindingContext As ModelBindingContext) As Object Implements IModelBinder.BindModel
            Dim valueType = bindingContext.ValueProvider.GetValue(bindingContext.ModelName & ".ValueType")
            If valueType Is Nothing Then Return Nothing

            Dim attribute As New ArbiterAttribute With {.ValueType = valueType.AttemptedValue}
            Dim type = attribute.GetValueType
            Dim valueContext As New ModelBindingContext With {
                .ModelMetadata = ModelMetadataProviders.Current.GetMetadataForType(Nothing, type),
                .ModelName = bindingContext.ModelName & ".Value",
                .ModelState = bindingContext.ModelState,
                .ValueProvider = bindingContext.ValueProvider}
            attribute.Value = ModelBinders.Binders.GetBinder(type).BindModel(controllerContext, valueContext)
            Return attribute
        End Function

    End Class

    ''' <summary>
    ''' Binds a posted feature set into a FeatureSet: its groups through the group binder.
    ''' </summary>
    Public Class IFeatureSetBinder
        Inherits LorroZa.Web.Binders.ModelBinderBase

        Protected Overrides Function CreateModel(controllerContext As ControllerContext, bindingContext As ModelBindingContext, modelType As Type) As Object
            bindingContext.ModelMetadata = ModelMetadataProviders.Current.GetMetadataForType(Nothing, GetType(FeatureSet))
            Return New FeatureSet
        End Function

    End Class

    ''' <summary>
    ''' Binds a posted feature group into a FeatureGroup: its features through the feature binder.
    ''' </summary>
    Public Class IFeatureGroupBinder
        Inherits LorroZa.Web.Binders.ModelBinderBase

        Protected Overrides Function CreateModel(controllerContext As ControllerContext, bindingContext As ModelBindingContext, modelType As Type) As Object
            bindingContext.ModelMetadata = ModelMetadataProviders.Current.GetMetadataForType(Nothing, GetType(FeatureGroup))
            Return New FeatureGroup
        End Function

    End Class

    ''' <summary>
    ''' Binds a posted feature as the class that its Binding names, built on the target context
    ''' that it was posted in, with its posted values. Its Editor is not bound: a feature reads
    ''' it from the target, which the engine loads after binding.
    ''' </summary>
    Public Class FeatureBinder
        Inherits LorroZa.Web.Binders.ModelBinder

        Protected Overrides Function CreateModelInstance(bindingContext As ModelBindingContext, modelType As Type) As Object
            Return Activator.CreateInstance(modelType, FindContext(bindingContext.ModelName))
        End Function

        Protected Overrides Sub BindProperty(controllerContext As ControllerContext, bindingContext As ModelBindingContext, propertyDescriptor As PropertyDescriptor)
            Select Case propertyDescriptor.Name
                Case "Editor"
                Case Else
                    MyBase.BindProperty(controllerContext, bindingContext, propertyDescriptor)
            End Select
        End Sub

        ''' <summary>
        ''' The nearest target context bound above the model name ("context.FeatureSet.Groups[0].Features[1]"
        ''' finds "context").
        ''' </summary>
        Private Shared Function FindContext(modelName As String) As TargetContext
            Dim parts = modelName.Split("."c)
            For count = parts.Length - 1 To 0 Step -1
                Dim entry = LorroZa.Web.ObjectGraphContext.FindByKey(String.Join(".", parts.Take(count)))
                If entry IsNot Nothing AndAlso TypeOf entry.Instance Is TargetContext Then Return DirectCast(entry.Instance, TargetContext)
            Next
            Return Nothing
        End Function

    End Class

End Namespace
