Imports System.Web
Imports LorroZa.Web.Utilities
Imports LorroZa.Web.Extensions
Imports System.ComponentModel
Imports LorroZa.Web
Imports LorroZa.Web.Resources

Namespace Binders
    ''' <summary>
    ''' Extends the default MVC binder. It registers each bound object in ObjectGraphContext, reads
    ''' the raw form when request validation is off for the target, hands JSON-encoded models to
    ''' JsonBinderUtil, and runs IRuleValidator rules after the model is updated.
    ''' </summary>
    Public Class ModelBinderV5 : Inherits System.Web.Mvc.DefaultModelBinder

#Region " Overides "

        Protected Overrides Function GetModelProperties(ByVal controllerContext As System.Web.Mvc.ControllerContext, ByVal bindingContext As System.Web.Mvc.ModelBindingContext) As System.ComponentModel.PropertyDescriptorCollection
            'Add the object to the graph so the ModelState can access it during validation.
            LorroZa.Web.ObjectGraphContext.Add(bindingContext.ModelName, bindingContext.Model)
            ' The base binder calls GetModelProperties for each complex object before binding its
            ' properties, so the object is already registered under its model name when validation
            ' reads it.
            Return MyBase.GetModelProperties(controllerContext, bindingContext)
        End Function

        Public Overrides Function BindModel(ByVal controllerContext As System.Web.Mvc.ControllerContext, ByVal bindingContext As System.Web.Mvc.ModelBindingContext) As Object
            Dim model As Object = Nothing
            ' BinderUtil decides from the controller and binding contexts whether request
            ' validation applies. When it does not, the raw form is put in front of the existing
            ' providers.
            Dim skipValidation As Boolean = Not BinderUtil.IsRequestValidationEnabled(controllerContext, bindingContext)
            If skipValidation Then
                ' Mono's Request.Unvalidated.Form is the form that dynamic validation wraps, validating each value read:
                ' the form as posted is read first, from the collections that the dynamic validation keeps.
                Dim form As Func(Of System.Collections.Specialized.NameValueCollection) = Nothing, queryString As Func(Of System.Collections.Specialized.NameValueCollection) = Nothing
                ' GetUnvalidatedCollections fills both delegates; only the form delegate is
                ' invoked below.
                Microsoft.Web.Infrastructure.DynamicValidationHelper.ValidationUtility.GetUnvalidatedCollections(HttpContext.Current, form, queryString)
                ' ValueProviderCollection searches providers in order, so a key found in the raw
                ' form wins. Keys that are absent from the form still resolve through the original
                ' provider.
                bindingContext.ValueProvider = New System.Web.Mvc.ValueProviderCollection({New System.Web.Mvc.NameValueCollectionValueProvider(form(), System.Globalization.CultureInfo.CurrentCulture), bindingContext.ValueProvider})
            End If
            Try
                ' JSON-encoded models skip the base binder entirely and are decoded by
                ' JsonBinderUtil, honouring skipValidation.
                If JsonBinderUtil.IsModelJsonEncoded(bindingContext, skipValidation) Then
                    model = JsonBinderUtil.DecodeJson(bindingContext, skipValidation)
                Else
                    model = MyBase.BindModel(controllerContext, bindingContext)
                End If
            Catch e As Global.System.Web.HttpRequestValidationException
                ' When a value trips request validation, the returned object is the attempted
                ' string, read with validation skipped, rather than an instance of the model type.
                ' The added error makes ModelState invalid, so actions that check IsValid reject
                ' it.
                model = bindingContext.ValueProvider.GetValidatedValue(bindingContext.ModelName, True).AttemptedValue
                BinderUtil.AddErrorToModelState(bindingContext, LorroZa_Web.HTTP_REQUEST_VALIDATION_ERR_MSG)
            End Try
            Return model
        End Function

        Protected Overrides Sub OnModelUpdated(ByVal controllerContext As System.Web.Mvc.ControllerContext, ByVal bindingContext As System.Web.Mvc.ModelBindingContext)
            MyBase.OnModelUpdated(controllerContext, bindingContext)
            ' Business rules run only after the base update, which includes the standard property
            ' and model validation.
            ProcessBusinessRuleValidator(bindingContext.Model, bindingContext)
        End Sub

        Protected Overrides Function OnPropertyValidating(ByVal controllerContext As System.Web.Mvc.ControllerContext, ByVal bindingContext As System.Web.Mvc.ModelBindingContext, ByVal propertyDescriptor As System.ComponentModel.PropertyDescriptor, ByVal value As Object) As Boolean
            ' JsonBinderUtil checks each property value against request validation before the base
            ' validation runs.
            JsonBinderUtil.ValidateRequest(controllerContext, bindingContext, propertyDescriptor, value)
            Return MyBase.OnPropertyValidating(controllerContext, bindingContext, propertyDescriptor, value)
        End Function

        Protected Sub ProcessBusinessRuleValidator(ByVal model As Object, ByVal bindingContext As System.Web.Mvc.ModelBindingContext)
            If TypeOf model Is LorroZa.Web.IRuleValidator Then
                ' If a NoValidate key is present in the query string, with any value, Validate is
                ' skipped, but the violations already held by RuleViolationManager are still
                ' copied.
                If HttpContext.Current.Request.QueryString("NoValidate") Is Nothing Then
                    ' The call is late-bound on an Object, so it resolves to the model's Validate
                    ' method at run time.
                    model.Validate()
                End If
                'Add model errors to model state.
                For Each v As ValidationViolation In RuleViolationManager.ValidationViolations
                    ' Violations come from RuleViolationManager rather than from the model, and
                    ' each one writes itself into this binding's ModelState.
                    v.AddToModelState(bindingContext.ModelState)
                Next
            End If
        End Sub

#End Region

    End Class

End Namespace
