Imports System.Globalization
Imports System.IO
Imports System.Web
Imports System.Web.Mvc
Imports LorroZa.Web.Binders
Imports LorroZa.Web.Utilities

''' <summary>
''' Abstract, so a binder can only make a Shape through a concrete type named in the request.
''' </summary>
Public MustInherit Class Shape
    Public Property Name As String
End Class

Public Class Circle
    Inherits Shape
    Implements IRuleValidator

    Public Property Radius As Integer

    Public Sub Validate() Implements IRuleValidator.Validate
        ' The violation is keyed by property name. The binding test shows it reaching ModelState
        ' under the model's prefix, as "shape.Radius".
        If Radius <= 0 Then RuleViolationManager.ValidationViolations.Add(New ValidationViolation(Me, "Radius", "The radius must be positive."))
    End Sub
End Class

Public Class ModelBinderTests

    Shared Sub New()
        ' MVC's metadata cache opens MemoryCache.Default, whose settings Mono reads through the web
        ' configuration once a request is current: open it before any request is set.
        HttpContext.Current = Nothing
        ' The value is unused, since reading Default is what opens the cache.
        Dim unused = System.Runtime.Caching.MemoryCache.Default
    End Sub

    Private Shared Function Bind(query As String, modelName As String, modelType As Type, ByRef modelState As ModelStateDictionary) As Object
        ' Each Bind sets a new current request carrying the given query string. The URL's path is
        ' fixed.
        HttpContext.Current = New HttpContext(New HttpRequest("", "http://localhost/hub/shapes/save", query), New HttpResponse(New StringWriter()))
        ' The metadata is for the declared type, Shape here, so the concrete type must come from
        ' the request's "Binding" value.
        Dim context As New ModelBindingContext With {
            .ModelName = modelName,
            .ModelMetadata = ModelMetadataProviders.Current.GetMetadataForType(Nothing, modelType),
            .ValueProvider = New NameValueCollectionValueProvider(HttpContext.Current.Request.QueryString, CultureInfo.InvariantCulture)
        }
        Dim model = New Binders.ModelBinder().BindModel(New ControllerContext(), context)
        ' BindModel returns only the model, so ModelState goes back through the ByRef argument.
        modelState = context.ModelState
        Return model
    End Function

    <Fact>
    Public Sub TheRequestNamesTheConcreteTypeThatIsBoundWithItsValues()
        Dim state As ModelStateDictionary = Nothing
        Dim model = Bind("shape.Binding=LorroZa.Web.Tests.Circle&shape.Name=wheel&shape.Radius=5", "shape", GetType(Shape), state)

        Dim circle = Assert.IsType(Of Circle)(model)
        Assert.Equal("wheel", circle.Name)
        Assert.Equal(5, circle.Radius)
        Assert.True(state.IsValid)
    End Sub

    <Fact>
    Public Sub TheModelsOwnRuleViolationsReachTheModelStateUnderTheirKey()
        Dim state As ModelStateDictionary = Nothing
        Bind("shape.Binding=LorroZa.Web.Tests.Circle&shape.Radius=0", "shape", GetType(Shape), state)

        Assert.Equal("The radius must be positive.", state("shape.Radius").Errors.Single().ErrorMessage)
    End Sub

    <Fact>
    Public Sub NoValidateInTheQueryLeavesTheModelsRulesUnrun()
        Dim state As ModelStateDictionary = Nothing
        ' NoValidate sits outside the "shape." prefix, as a request-wide flag.
        Bind("NoValidate=1&shape.Binding=LorroZa.Web.Tests.Circle&shape.Radius=0", "shape", GetType(Shape), state)

        Assert.True(state.IsValid)
    End Sub

    <Fact>
    Public Sub AnUnknownTypeNameBindsNothing()
        Dim state As ModelStateDictionary = Nothing
        ' No type of that name exists here, so the binder returns Nothing rather than a Shape.
        Assert.Null(Bind("shape.Binding=LorroZa.Web.Tests.Square&shape.Radius=1", "shape", GetType(Shape), state))
    End Sub

    <Fact>
    Public Sub AJsonArrayValueIsDecodedIntoAListModel()
        ' The list arrives as one URL-encoded JSON array under the model name.
        HttpContext.Current = New HttpContext(New HttpRequest("", "http://localhost/", "ids=" & HttpUtility.UrlEncode("[3,1,2]")), New HttpResponse(New StringWriter()))
        Dim context As New ModelBindingContext With {
            .ModelName = "ids",
            .ModelMetadata = ModelMetadataProviders.Current.GetMetadataForType(Nothing, GetType(List(Of Integer))),
            .ValueProvider = New NameValueCollectionValueProvider(HttpContext.Current.Request.QueryString, CultureInfo.InvariantCulture)
        }

        ' The decoded list keeps the array's order.
        Assert.Equal(New List(Of Integer) From {3, 1, 2}, JsonBinderUtil.DecodeJson(context))
    End Sub

End Class
