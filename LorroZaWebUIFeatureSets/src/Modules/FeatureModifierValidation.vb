' Runs before features are loaded, and only when validation is requested, over every feature of
' the context's feature set. For each public property, the attributes implementing
' IValidateModifier are validated against details built from that property's MicroEditor
' attribute. For each flex handler, every modifier is first activated and then the ones
' implementing IValidateModifier are validated. Each call receives fresh FlexEditorDetails for the
' handler's editor and ID.
Imports LorroZa.Web.UI.FeatureSets.Editors.Modifiers
Imports System.Reflection

Namespace Modules
Public Class FeatureModifierValidation
	Inherits FeatureSetModule

	Public Sub New()
	End Sub

    Public Overrides Sub OnProcessFeaturesStart(args As FeatureSetEngineEventArgs)

        For Each feature As IFeature In args.Context.FeatureSet.GetFeatureList()
            IterateFeatureProperties(feature)
            IterateFeatureFlexHandlers(feature)
        Next

    End Sub

    Public Overrides Function AllowModuleExecution(args As FeatureSetEngineEventArgs) As Boolean
        ' And does not short-circuit, so both flags are read; the result is True only when
        ' features are not loaded and validation is on.
        Return Not args.FeaturesLoaded And args.ShouldValidate
    End Function

#Region "Handle Feature Properties"

    Private Sub IterateFeatureProperties(feature As IFeature)

        ' GetProperties with no arguments returns the public properties, inherited ones included.
        For Each compProperty As System.Reflection.PropertyInfo In feature.GetType().GetProperties()
            IteratePropertyModifiers(feature, compProperty)
        Next

    End Sub

    Private Sub IteratePropertyModifiers(feature As IFeature, info As PropertyInfo)

        Dim validationModifiers As List(Of Object) = info.GetCustomAttributes(GetType(IValidateModifier), True).ToList()
        For Each validationModifier As Object In validationModifiers
            ' DirectCast throws InvalidCastException for an attribute that implements
            ' IValidateModifier without deriving from EditorModifier.
            InvokePropertyModifierValidation(feature, info, DirectCast(validationModifier, EditorModifier))
        Next

    End Sub

    Private Sub InvokePropertyModifierValidation(feature As IFeature, propInfo As PropertyInfo, modifier As EditorModifier)

        If Not modifier Is Nothing Then
            Dim details As MicroEditorDetails = GetEditorDetails(feature, propInfo)
            Dim modifierEvArgs As New EditorModifierEventArgs(modifier, feature, details.Editor, details)
            modifier.Validate(modifierEvArgs)
        End If

    End Sub

    Private Function GetEditorDetails(feature As IFeature, info As PropertyInfo) As MicroEditorDetails

        ' A property without a MicroEditor attribute yields Nothing here, and the details are
        ' still built with it.
        Dim attribute As MicroEditor = info.GetCustomAttribute(Of MicroEditor)
        Return New PropEditorDetails(feature, attribute, info)

    End Function

#End Region

#Region "Handle Feature Flex Handlers"

    Private Sub IterateFeatureFlexHandlers(feature As IFeature)

        For Each handlerKey As String In feature.Flex.Handlers.Keys
            IterateFlexHandlerModifiers(feature, feature.Flex.Handlers(handlerKey))
        Next

    End Sub

    Private Sub IterateFlexHandlerModifiers(feature As IFeature, handler As FlexHandler)

        ' Every modifier on the handler is activated before any of them is validated.
        For Each modifier As EditorModifier In handler.Modifiers
            InvokeFlexHandlerActivation(feature, handler, modifier)
        Next

        For Each obj As Object In handler.Modifiers
            ' Only modifiers implementing IValidateModifier reach validation.
            If GetType(IValidateModifier).IsAssignableFrom(obj.GetType()) Then
                InvokeFlexHandlerValidation(feature, handler, DirectCast(obj, EditorModifier))
            End If
        Next

    End Sub

	Private Sub InvokeFlexHandlerActivation(feature As IFeature, handler As FlexHandler, modifier As EditorModifier)

		If modifier IsNot Nothing Then
			Dim details As MicroEditorDetails = New FlexEditorDetails(feature, handler.Editor, handler.ID)
			Dim modifierEvArgs As New EditorModifierEventArgs(modifier, feature, details.Editor, details)
			modifier.Activate(modifierEvArgs)
		End If

	End Sub

	Private Sub InvokeFlexHandlerValidation(feature As IFeature, handler As FlexHandler, modifier As EditorModifier)

		If modifier IsNot Nothing Then
			Dim details As MicroEditorDetails = New FlexEditorDetails(feature, handler.Editor, handler.ID)
			Dim modifierEvArgs As New EditorModifierEventArgs(modifier, feature, details.Editor, details)
			modifier.Validate(modifierEvArgs)
		End If

	End Sub

#End Region

End Class
End Namespace
