Namespace Binders
    Public Class ModelBinderRegistration

        Public Shared Sub Register()
            System.Web.Mvc.ModelBinders.Binders.Add(GetType(LorroZa.Models.PageAndSortInfo), New LorroZa.Models.PageAndSortInfoModelBinder)
            System.Web.Mvc.ModelBinders.Binders.Add(GetType(LorroZa.Models.Views.FilterModel), New LorroZa.Models.Views.FilterModelBinder)
        End Sub

    End Class
End Namespace
