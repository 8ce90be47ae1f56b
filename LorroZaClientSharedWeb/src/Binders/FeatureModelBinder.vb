Imports LorroZa.Models.Common
Imports System.Web.Mvc
Imports LorroZa.Web
Imports Sydatra.Client.Web

Namespace Binders
	Public Class FeatureModelBinder : Inherits ModelBinderV5

		''' <summary>
		''' Creates a model from the specified type.
		''' </summary>
		''' <param name="controllerContext">The controller context.</param>
		''' <param name="bindingContext">The binding context.</param>
		Protected Overrides Function CreateModel(controllerContext As System.Web.Mvc.ControllerContext, bindingContext As System.Web.Mvc.ModelBindingContext, modelType As Type) As Object

			Dim model = Nothing

			' The concrete type comes from the posted "<ModelName>.Binding" value, for example
			' "Prospect.Features[0].Binding".
			Dim bindingType = GetBindingType(bindingContext)

			' A model is built only when the declared type is Feature and the posted type is a
			' Feature subtype. Otherwise this returns Nothing.
			If modelType.Equals(GetType(Feature)) AndAlso bindingType IsNot Nothing AndAlso
				GetType(Feature).IsAssignableFrom(bindingType) Then

				' Metadata must be switched to the subtype before creation so that the subtype's
				' own properties bind.
				bindingContext.ModelMetadata = ModelMetadataProviders.Current.GetMetadataForType(Nothing, bindingType)

				model = MyBase.CreateModel(controllerContext, bindingContext, bindingType)

			End If

			Return model

		End Function

		Protected Overrides Sub OnModelUpdated(controllerContext As System.Web.Mvc.ControllerContext, bindingContext As System.Web.Mvc.ModelBindingContext)

			MyBase.OnModelUpdated(controllerContext, bindingContext)

			Dim model As Feature = TryCast(bindingContext.Model, Feature)

			' The owner is found under the model name with its last segment removed.
			Dim fMaster As FeaturedObject = GetFeaturedObject(bindingContext)

			If model IsNot Nothing Then
				model.SetReference(fMaster)
			End If

		End Sub

		''' <summary>
		''' Need to be cautious when doing this, if property name ends 
		''' up not being the last part of the modelname during array 
		''' posts!
		''' </summary>
		Private Function GetFeaturedObject(context As System.Web.Mvc.ModelBindingContext) As FeaturedObject

			' Example: "Prospect.Features[0]" splits into "Prospect" and "Features[0]". Dropping
			' the last part leaves "Prospect", the owner's key.
			Dim parts As List(Of String) = New List(Of String)(context.ModelName.Split(Convert.ToChar(".")))

			Dim propertyName As String = String.Empty

			parts.RemoveRange(parts.Count - 1, 1)

            Return TryCast(ObjectGraphContext.FindByKey(String.Join(".", parts)).Instance, FeaturedObject)

        End Function


		''' <summary>
		''' Gets the type of the feature to bind.
		''' </summary>
		''' <param name="bindingContext">The binding context.</param>
		Private Function GetBindingType(bindingContext As System.Web.Mvc.ModelBindingContext) As Type

			Dim result As Type = Nothing

			Dim binding As String = GetBinding(bindingContext)

			If binding IsNot Nothing Then
				result = Sydatra.Client.Environment.ClientEnvironment.Assemblies.GetType(binding, False)
			End If

			Return result

		End Function

		Private Function GetBinding(bindingContext As System.Web.Mvc.ModelBindingContext) As String
			Return bindingContext.ValueProvider.GetValue(bindingContext.ModelName + ".Binding")?.AttemptedValue
		End Function

	End Class
End Namespace
