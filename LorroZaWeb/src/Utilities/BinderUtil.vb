Imports Sydatra.Client
Imports Sydatra.Services.Validation
Imports LorroZa.Web.Extensions

Namespace Utilities
    Public Class BinderUtil
        ''' <summary>
        ''' Both the controller's ValidateRequest flag and the metadata must allow validation. The
        ''' metadata is the property's when a descriptor is given, otherwise the model's.
        ''' </summary>
        Public Shared Function IsRequestValidationEnabled(controllerContext As System.Web.Mvc.ControllerContext, bindingContext As System.Web.Mvc.ModelBindingContext, Optional propertyDescriptor As System.ComponentModel.PropertyDescriptor = Nothing) As Boolean
            Dim metadata = If(propertyDescriptor Is Nothing, bindingContext.ModelMetadata, bindingContext.PropertyMetadata(propertyDescriptor.Name))
            Return controllerContext.Controller.ValidateRequest AndAlso metadata.RequestValidationEnabled
        End Function

        ''' <summary>
        ''' Reads the raw posted text for the model name, or for "ModelName.PropertyName" when a
        ''' descriptor is given. Returns Nothing when the provider has no value for that key.
        ''' </summary>
        Public Shared Function GetProviderValue(bindingContext As System.Web.Mvc.ModelBindingContext, Optional propertyDescriptor As System.ComponentModel.PropertyDescriptor = Nothing, Optional skipValidation As Boolean = False) As String
            Dim returnValue As String = Nothing
            Dim valueProviderResult As System.Web.Mvc.ValueProviderResult = Nothing

            If propertyDescriptor Is Nothing Then
                valueProviderResult = bindingContext.ValueProvider.GetValidatedValue(bindingContext.ModelName, skipValidation)
            Else
                valueProviderResult = bindingContext.ValueProvider.GetValidatedValue(String.Format("{0}.{1}", bindingContext.ModelName, propertyDescriptor.Name), skipValidation)
            End If

            If valueProviderResult IsNot Nothing Then
                returnValue = valueProviderResult.AttemptedValue
            End If

            Return returnValue
        End Function

        Public Shared Sub AddErrorToModelState(bindingContext As System.Web.Mvc.ModelBindingContext, message As String)
            ' The ModelState indexer yields Nothing for a missing key, so a new entry is created
            ' and added before errors are attached.
            Dim modelState As System.Web.Mvc.ModelState = bindingContext.ModelState(bindingContext.ModelName)

            If modelState Is Nothing Then
                modelState = New System.Web.Mvc.ModelState()
                bindingContext.ModelState.Add(bindingContext.ModelName, modelState)
            End If

            ' A message identical to one already recorded for this key is not added a second time.
            If modelState.Errors.Where(Function(e) e.ErrorMessage = message).Count = 0 Then
                modelState.Errors.Add(message)
            End If
        End Sub

    End Class

    ''' <summary>
    ''' Decides whether a posted value is JSON text whose shape fits the target type, decodes it,
    ''' and checks string values in JSON requests for markup.
    ''' </summary>
    Public Class JsonBinderUtil
        Public Shared Function IsRequestValidationEnabled(controllerContext As System.Web.Mvc.ControllerContext, bindingContext As System.Web.Mvc.ModelBindingContext, propertyDescriptor As System.ComponentModel.PropertyDescriptor) As Boolean
            Return controllerContext.Controller.ValidateRequest AndAlso bindingContext.PropertyMetadata(propertyDescriptor.Name).RequestValidationEnabled
        End Function

        Public Shared Function IsJsonRequest(controllerContext As System.Web.Mvc.ControllerContext) As Boolean
            ' Prefix match, so "application/json; charset=utf-8" also counts as a JSON request.
            Return controllerContext.HttpContext.Request.ContentType.StartsWith("application/json", StringComparison.OrdinalIgnoreCase)
        End Function

        Public Shared Function DecodeJson(bindingContext As System.Web.Mvc.ModelBindingContext, Optional skipValidation As Boolean = False) As Object
            ' The posted text is read here and read again inside IsModelJsonEncoded.
            Dim modelJson As String = BinderUtil.GetProviderValue(bindingContext, , skipValidation)
            Dim deserializedObject As Object = Nothing

            ' Decoding happens only when the text's first character fits the model type. Otherwise
            ' Nothing is returned, which includes all plain values.
            If IsModelJsonEncoded(bindingContext, skipValidation) Then
                deserializedObject = Serialization.JsonNet.Decode(modelJson, bindingContext.ModelType)
            End If

            Return deserializedObject
        End Function

        Public Shared Function DecodeJson(bindingContext As System.Web.Mvc.ModelBindingContext, propertyDescriptor As System.ComponentModel.PropertyDescriptor) As Object
            Dim deserializedObject As Object = Nothing
            ' No skipValidation is passed here, so the default of False applies.
            Dim modelJson As String = BinderUtil.GetProviderValue(bindingContext, propertyDescriptor)

            If IsPropertyJsonEncoded(bindingContext, propertyDescriptor) Then
                deserializedObject = Serialization.JsonNet.Decode(modelJson, propertyDescriptor.PropertyType)
            End If

            Return deserializedObject
        End Function

        Public Shared Function IsModelJsonEncoded(bindingContext As System.Web.Mvc.ModelBindingContext, Optional skipValidation As Boolean = False) As Boolean
            Dim value As String = BinderUtil.GetProviderValue(bindingContext, , skipValidation)

            ' A list model accepts text starting with "[". A non-primitive, non-String model
            ' accepts text starting with "{".
            Return CanDecodeJsonToList(bindingContext, value) OrElse CanDecodeJsonToObject(bindingContext, value)
        End Function

        Public Shared Function IsPropertyJsonEncoded(bindingContext As System.Web.Mvc.ModelBindingContext, propertyDescriptor As System.ComponentModel.PropertyDescriptor) As Boolean
            Dim value As String = BinderUtil.GetProviderValue(bindingContext, propertyDescriptor)

            Return CanDecodeJsonToList(bindingContext, propertyDescriptor, value) OrElse CanDecodeJsonToObject(bindingContext, propertyDescriptor, value)
        End Function

        Public Shared Sub ValidateRequest(controllerContext As System.Web.Mvc.ControllerContext, bindingContext As System.Web.Mvc.ModelBindingContext, propertyDescriptor As System.ComponentModel.PropertyDescriptor, value As Object)
            Dim requestValidationEnabled As Boolean = BinderUtil.IsRequestValidationEnabled(controllerContext, bindingContext, propertyDescriptor)
            Dim propertyName As String = String.Format("{0}.{1}", bindingContext.ModelName, propertyDescriptor.Name)

            ' Only JSON requests with string values are checked. When validation is enabled and
            ' markup is found, a violation keyed "ModelName.PropertyName" with the resource
            ' message is recorded.
            If IsJsonRequest(controllerContext) Then
                If TypeOf (value) Is String Then
                    If requestValidationEnabled AndAlso StringUtil.ContainsHtml(CStr(value)) Then
                        RuleViolationManager.ValidationViolations.Add(New ValidationViolation(propertyName, My.Resources.HTTP_REQUEST_VALIDATION_ERR_MSG))
                    End If
                End If
            End If
        End Sub

        Private Shared Function IsListModel(type As Type) As Boolean
            ' Matched by the interface name "IList`1", so List(Of T) and one-dimensional arrays
            ' both count as lists.
            Return type.GetInterface(GetType(IList(Of )).Name) IsNot Nothing
        End Function

        Private Shared Function IsObjectModel(type As Type) As Boolean
            ' Decimal, Date and list types are not primitive, so they count as object models too.
            ' Only primitives and String are excluded.
            Return Not type.IsPrimitive AndAlso Not type.Equals(GetType(String))
        End Function

        Private Shared Function CanDecodeJsonToList(bindingContext As System.Web.Mvc.ModelBindingContext, value As String) As Boolean
            Return IsListModel(bindingContext.ModelType) AndAlso StringUtil.IsJsonArray(value)
        End Function

        Private Shared Function CanDecodeJsonToList(bindingContext As System.Web.Mvc.ModelBindingContext, propertyDescriptor As System.ComponentModel.PropertyDescriptor, value As String) As Boolean
            Return IsListModel(propertyDescriptor.PropertyType) AndAlso StringUtil.IsJsonArray(value)
        End Function

        Private Shared Function CanDecodeJsonToObject(bindingContext As System.Web.Mvc.ModelBindingContext, value As String) As Boolean
            Return IsObjectModel(bindingContext.ModelType) AndAlso StringUtil.IsJsonObject(value)
        End Function

        Private Shared Function CanDecodeJsonToObject(bindingContext As System.Web.Mvc.ModelBindingContext, propertyDescriptor As System.ComponentModel.PropertyDescriptor, value As String) As Boolean
            Return IsObjectModel(propertyDescriptor.PropertyType) AndAlso StringUtil.IsJsonObject(value)
        End Function
    End Class

    Public Class FileUtilities
        ''' <summary>
        ''' Returns False at the first character that Path.GetInvalidFileNameChars lists, for
        ''' example "/" in "a/b.txt".
        ''' </summary>
        Public Shared Function IsFileNameValid(name As String) As Boolean
            Dim isValid As Boolean = True

            For Each character As Char In IO.Path.GetInvalidFileNameChars
                If name.Contains(character) Then
                    isValid = False
                    Exit For
                End If
            Next

            Return isValid
        End Function
    End Class

    Public Class StringUtil
        ''' <summary>
        ''' First-character markers used to guess whether a value is JSON.
        ''' </summary>
        Public Shared JSON_ARRAY_CHAR As String = "["

        Public Shared JSON_OBJECT_CHAR As String = "{"

        Public Shared Function ContainsHtml(value As String) As Boolean
            Dim returnValue As Boolean = False

            ' Null, empty or whitespace-only text is treated as having no markup, without running
            ' the regex.
            If Not String.IsNullOrWhiteSpace(value) Then
                returnValue = ValidationConstants.CONTAINS_MARKUP_REGEX.IsMatch(value)
            End If

            Return returnValue
        End Function

        Public Shared Function IsJsonArray(value As String) As Boolean
            Return IsJson(value, JSON_ARRAY_CHAR)
        End Function

        Public Shared Function IsJsonObject(value As String) As Boolean
            Return IsJson(value, JSON_OBJECT_CHAR)
        End Function

        Private Shared Function IsJson(value As String, firstCharacter As String) As Boolean
            ' Only the first character is checked, with no trimming: " [1]" is not taken as a JSON
            ' array, while "[x" is.
            Return (value IsNot Nothing AndAlso value.StartsWith(firstCharacter))
        End Function

        Private Shared Function IsJson(value As String) As Boolean
            Return IsJsonArray(value) Or IsJsonObject(value)
        End Function

    End Class

    Public Class MvcView

        ''' <summary>
        ''' Empty string when the query string has no dialogId.
        ''' </summary>
        Public Shared ReadOnly Property DialogID As String
            Get
                Return If(System.Web.HttpContext.Current.Request.QueryString("dialogId"), String.Empty)
            End Get
        End Property

        Public Shared ReadOnly Property IsDialog As Boolean
            Get
                ' True whenever the dialogId key is present, even for "?dialogId=" with an empty
                ' value, in which case DialogID is also empty.
                Return System.Web.HttpContext.Current.Request.QueryString("dialogId") IsNot Nothing
            End Get
        End Property

    End Class

End Namespace
