' Serves the column and filter design dialogs for the active view. Each GET builds its dialog
' model from the inherited ActiveViewState and renders a fixed view path. Each POST saves the
' bound model and replies with a bare 200 status.
Imports System.Web.Mvc
Imports System.Net
Imports LorroZa.Models.Views
Imports LorroZa.Web.Hub.Attributes

<IgnoreLicenseCheck>
Public Class ViewDesignController
  Inherits ViewControllerBase

  <HttpGet>
  Function ColumnsDialog() As ActionResult
    Return View("~/Views/View/Dialogs/ViewDesignColumnsDialog.vbhtml", New ViewDesignColumnsDialog(Me.ActiveViewState))
  End Function

  <HttpPost>
  Function ColumnsDialog(model As ViewDesignColumnsDialog) As ActionResult
    ' An exception from Save propagates, so the client gets an error instead of the 200.
    model.Save()
    Return New HttpStatusCodeResult(HttpStatusCode.OK)
  End Function

  <HttpGet>
  Function FiltersDialog() As ActionResult
    Return View("~/Views/View/Dialogs/ViewDesignFiltersDialog.vbhtml", New ViewDesignFiltersDialog(Me.ActiveViewState))
  End Function

  <HttpPost>
  Function FiltersDialog(model As ViewDesignFiltersDialog) As ActionResult
    model.Save()
    Return New HttpStatusCodeResult(HttpStatusCode.OK)
  End Function

End Class
