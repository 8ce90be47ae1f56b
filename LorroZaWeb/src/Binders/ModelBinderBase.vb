Imports System.ComponentModel
Imports System.Web.Mvc

Namespace Binders
    Public Class ModelBinderBase
        Inherits DefaultModelBinder

        Protected Overrides Function GetModelProperties(controllerContext As System.Web.Mvc.ControllerContext, bindingContext As System.Web.Mvc.ModelBindingContext) As System.ComponentModel.PropertyDescriptorCollection
            ' DefaultModelBinder calls this once the model exists and before its properties are
            ' bound, so each complex object being bound is recorded in ObjectGraphContext under
            ' its model name.
            ObjectGraphContext.Add(bindingContext.ModelName, bindingContext.Model)

            Return MyBase.GetModelProperties(controllerContext, bindingContext)
        End Function


        Protected Overrides Sub OnModelUpdated(controllerContext As System.Web.Mvc.ControllerContext, bindingContext As System.Web.Mvc.ModelBindingContext)
            MyBase.OnModelUpdated(controllerContext, bindingContext)

            ' Any NoValidate key skips rule validation, whatever its value: "?NoValidate=" yields
            ' an empty string, not Nothing.
            Dim reqValidation As String = System.Web.HttpContext.Current.Request.QueryString.Item("NoValidate")

            If reqValidation Is Nothing Then
                ' Rule validation runs only after the base class has finished its own
                ' model-updated handling.
                RuleValidation.Execute(bindingContext.Model, bindingContext)
            End If
        End Sub

    End Class
End Namespace
