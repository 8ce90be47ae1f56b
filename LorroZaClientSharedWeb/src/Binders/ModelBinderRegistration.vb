Namespace Binders
    Public Class ModelBinderRegistration

        Public Shared Sub Register()
            System.Web.Mvc.ModelBinders.Binders.Add(GetType(LorroZa.Models.PageAndSortInfo), New LorroZa.Models.PageAndSortInfoModelBinder)
            System.Web.Mvc.ModelBinders.Binders.Add(GetType(LorroZa.Models.Views.FilterModel), New LorroZa.Models.Views.FilterModelBinder)
            ' The featured object editors' posts: each feature as the class that its Binding names, on the object it was posted with.
            System.Web.Mvc.ModelBinders.Binders.Add(GetType(LorroZa.Models.Common.FeaturedObject), New FeaturedObjectModelBinder)
            System.Web.Mvc.ModelBinders.Binders.Add(GetType(LorroZa.Models.Common.Feature), New FeatureModelBinder)
        End Sub

    End Class
End Namespace
