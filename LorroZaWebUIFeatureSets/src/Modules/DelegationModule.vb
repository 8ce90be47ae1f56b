' For editors implementing IDelegate, calls the public parameterless method on the feature whose
' name is the editor's FunctionName, through reflection. When the editor also implements
' IDelegateAndCall, the method's return value is passed to the editor's public FunctionResult
' method.
Imports LorroZa.Web.UI.FeatureSets.Editors
Imports System.Reflection

Namespace Modules
Public Class DelegationModule
	Inherits EditorModule

	Public Sub New()
	End Sub

	Public Overrides Sub OnLoad(args As EditorModuleEventArgs)

		Dim result As Object = InvokeDelegateFunction(args.Feature, args.Editor)
		' The delegate runs even when no result call follows, and a missing feature method yields
		' Nothing, which is still handed to FunctionResult.
		If ExpectsResultFunctionCall(args.Editor) Then
			CallResultFunction(args.Editor, result)
		End If

	End Sub

	Public Overrides Function AllowModuleExecution(args As EditorModuleEventArgs) As Boolean
		Return TypeOf (args.Editor) Is IDelegate
	End Function

	Private Function GetDelegateFunctionName(editor As Editors.Editor) As String
		Return (DirectCast(editor, IDelegate)).FunctionName
	End Function

	Private Function InvokeDelegateFunction(feature As IFeature, editor As Editors.Editor) As Object

		Dim result As Object = Nothing
		Dim funcName As String = GetDelegateFunctionName(editor)
		' GetMethod by name alone throws AmbiguousMatchException when the feature has overloads of
		' that name.
		Dim method As MethodInfo = feature.GetType().GetMethod(funcName)
		If Not method Is Nothing Then
			result = method.Invoke(feature, Nothing)
		End If

		Return result

	End Function

	Private Sub CallResultFunction(editor As Editors.Editor, result As Object)

		Dim resultMethod As MethodInfo = editor.GetType().GetMethod("FunctionResult")
		If Not resultMethod Is Nothing Then
			result = resultMethod.Invoke(editor, New Object() {result})
		End If

	End Sub

	Private Function ExpectsResultFunctionCall(editor As Editors.Editor) As Boolean
		Return TypeOf (editor) Is IDelegateAndCall
	End Function

End Class
End Namespace
