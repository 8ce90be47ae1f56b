@ModelType LorroZa.Models.Common.FeaturedObjectEditor
<!DOCTYPE html>
<html>
<head><title>@Model.FeaturedObject.TypeName</title></head>
<body>
<h1>@Model.FeaturedObject.TypeName</h1>
@Using Html.BeginRouteForm("Hub", FormMethod.Post, New With {.enctype = Model.Encoding, .id = Model.ViewId})
    @Html.HiddenFor(Function(m) m.FeaturedObject.TypeName)
    @Html.HiddenFor(Function(m) m.FeaturedObject.ID)
    @For i = 0 To Model.FeaturedObject.Features.Count - 1
        Dim feature = Model.FeaturedObject.Features(i)
        @<fieldset>
            <legend>@feature.FeatureID</legend>
            <input type="hidden" name="FeaturedObject.Features[@i].Binding" value="@feature.Binding" />
            @If feature.FeatureView IsNot Nothing Then
                @Html.Partial(feature.FeatureView, feature)
            End If
        </fieldset>
    Next
    @<button type="submit">OK</button>
End Using
</body>
</html>
