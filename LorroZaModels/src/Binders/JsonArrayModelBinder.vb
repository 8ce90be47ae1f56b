' Binds a request value holding a JSON array string to an enumerable action parameter. BindModel
' takes the raw attempted value under the model name and rejects target types that are not
' enumerable. Types that a HashSet(Of String) can be assigned to go to HashSetDeserialize, and all
' other enumerable types go to DefaultDeserialize. Both return Nothing unless the text begins with
' "[".
Imports System.Web.Script.Serialization
Imports System.Web.Mvc
Imports System.Collections.Generic

Namespace Binders
    Public Class JsonArrayModelBinder
        Inherits DefaultModelBinder

        Public Overrides Function BindModel(controllerContext As ControllerContext, bindingContext As ModelBindingContext) As Object
            Dim isderivedfromhashset As Boolean = True
            ' The null-conditional yields Nothing when no value exists under the model name, and
            ' both deserializers then return a Nothing model.
            Dim value As String = bindingContext.ValueProvider.GetValue(bindingContext.ModelName)?.AttemptedValue
            Dim model As System.Collections.IEnumerable = Nothing

            If Not GetType(System.Collections.IEnumerable).IsAssignableFrom(bindingContext.ModelType) Then
                Throw New Exception("JsonArrayModelBinder can only model bind to objects that implement IEnumerable.")
            End If

            ' The flag is always True, so this only tests whether a HashSet(Of String) fits the
            ' model type. The non-generic IEnumerable also passes, so an IEnumerable parameter
            ' receives a HashSet.
            If isderivedfromhashset = bindingContext.ModelType.IsAssignableFrom(GetType(HashSet(Of String))) Then
                model = HashSetDeserialize(bindingContext.ModelType, value)
            Else
                model = DefaultDeserialize(bindingContext.ModelType, value)
            End If

            Return model
        End Function

        Public Function DefaultDeserialize(ByVal type As Type, value As String) As System.Collections.IEnumerable

            Dim returnvalue As System.Collections.IEnumerable = Nothing

            'make sure value is populated
            If Not value Is Nothing AndAlso value.StartsWith("[") Then
                ' Text with leading whitespace, or a JSON object, fails the "[" check and yields
                ' Nothing rather than an error.
                returnvalue = CType(New JavaScriptSerializer().Deserialize(value, type), System.Collections.IEnumerable)
            End If

            Return returnvalue
        End Function

        Public Function HashSetDeserialize(ByVal type As Type, value As String) As System.Collections.IEnumerable

            Dim tempList As List(Of String) = Nothing
            Dim model As HashSet(Of String) = Nothing

            'make sure value is populated
            If Not value Is Nothing AndAlso value.StartsWith("[") Then
                ' Duplicates collapse once the list becomes a set: ["a","b","a"] binds as a set of
                ' two items, a and b.
                tempList = New JavaScriptSerializer().Deserialize(Of List(Of String))(value)

                ' An interface type gets a HashSet(Of String); any other type needs a constructor
                ' that takes the list as its only argument.
                If type.IsInterface Then
                    model = New HashSet(Of String)(tempList)
                Else
                    model = CType(Activator.CreateInstance(type, tempList), HashSet(Of String))
                End If
            End If

            Return model
        End Function
    End Class
End Namespace
