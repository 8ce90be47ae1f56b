' Binds featured objects whose concrete type is named by a posted "<ModelName>.Binding" value,
' resolving that name through the client environment's assemblies before the base binder creates
' the instance. CreateModel stores the binding context so the Binding and BindingType properties
' can read it. After binding, each feature of the resulting object goes through
' ProcessBusinessRuleValidator.
Imports System.Web.Mvc
Imports LorroZa.Models.Common
Imports LorroZa.Web
Imports Sydatra.Client.Web
Namespace Binders
    Public Class FeaturedObjectModelBinder : Inherits ModelBinderV5

        ''' <summary>
        ''' Set in CreateModel; Binding and BindingType read it, so they only work after that
        ''' assignment.
        ''' </summary>
        Private Property CurrentBindingContext As System.Web.Mvc.ModelBindingContext


        Private ReadOnly Property Binding As String
            Get
                ' For model name "Items[0]" this reads the posted "Items[0].Binding" value;
                ' Nothing when no such key was posted.
                Return CurrentBindingContext.ValueProvider.
            GetValue(CurrentBindingContext.ModelName + ".Binding")?.
            AttemptedValue
            End Get
        End Property

        Private ReadOnly Property BindingType As Type
            Get
                If Binding Is Nothing Then
                    Return Nothing
                Else
                    ' Passing False returns Nothing for an unknown type name instead of throwing,
                    ' which sends CreateModel to its declared-type branch.
                    Return Sydatra.Client.Environment.ClientEnvironment.Assemblies.GetType(Binding, False)
                End If
            End Get
        End Property

        Protected Overrides Function CreateModel(controllerContext As System.Web.Mvc.ControllerContext, bindingContext As System.Web.Mvc.ModelBindingContext, modelType As Type) As Object

            Dim model As Object = Nothing

            CurrentBindingContext = bindingContext

            If BindingType IsNot Nothing AndAlso
                GetType(LorroZa.Models.Common.FeaturedObject).
                IsAssignableFrom(BindingType) Then

                ' Metadata is swapped to the resolved type so the base binder binds that type's
                ' properties, not only the declared type's.
                bindingContext.ModelMetadata = ModelMetadataProviders.Current.GetMetadataForType(Nothing, BindingType)

                model = MyBase.CreateModel(controllerContext, bindingContext, BindingType)

            Else
                model = MyBase.CreateModel(controllerContext, bindingContext, modelType)
            End If

            Return model


        End Function

        Protected Overrides Sub OnModelUpdated(controllerContext As System.Web.Mvc.ControllerContext, bindingContext As System.Web.Mvc.ModelBindingContext)

            MyBase.OnModelUpdated(controllerContext, bindingContext)

            Dim fo As FeaturedObject = TryCast(bindingContext.Model, FeaturedObject)

            If fo IsNot Nothing Then
                For Each feature As Feature In fo.Features
                    ProcessBusinessRuleValidator(feature, bindingContext)
                Next
            End If

        End Sub
    End Class

End Namespace
