' Registers the app's optimization bundles: one script bundle of shared internal assets and
' several CSS bundles. Each bundle is built from whole directory trees or from fixed file lists,
' and all of them are added to the collection passed in at application start.
Imports Sydatra.Client.Web.Bundling
Imports System.Web.Optimization
Namespace LorroZa
	Public Module BundleConfig
		Public Sub RegisterBundles(ByVal bundles As BundleCollection)
			' Script and CSS Bundles
			CreateScriptBundleForShared(bundles)
			CreateCssBundleForManage(bundles)
			CreateCssBundleForShared(bundles)
		End Sub
		Private Sub CreateScriptBundleForShared(ByVal bundles As BundleCollection)
			Dim js As Bundle = Nothing

			'Shared Internals
			js = New Bundle("~/assets/shared/internal/js")
			' The True argument searches subdirectories too, so a .js file added anywhere under
			' this folder joins the bundle without further registration.
			js.IncludeDirectory("~/areas/shared/assets/internal", "*.js", True)
			js.Orderer = New TopologicalSortOrderer
			bundles.Add(js)
		End Sub
		Private Sub CreateCssBundleForManage(ByVal bundles As BundleCollection)
			Dim css As StyleBundle = Nothing

			css = New StyleBundle("~/manage/css")
			' A StyleBundle adds CSS minification by default, so clearing its transforms serves
			' these files concatenated but unminified.
			css.Transforms.Clear()
			css.IncludeDirectory("~/scripts/pd-manage", "*.css", True)
			bundles.Add(css)
		End Sub
		Private Sub CreateCssBundleForShared(ByVal bundles As BundleCollection)
			Dim css As StyleBundle = Nothing

			css = New StyleBundle("~/baseline/css")
			css.Include("~/css/baseline/normalize.css")
			bundles.Add(css)

			css = New StyleBundle("~/consolidated/css")
			css.Include("~/css/framework.css",
				"~/css/site-button.css",
				"~/css/site-context-menu.css",
				"~/css/site-dialog.css",
				"~/css/site-searchbox.css",
				"~/css/site-splitter.css",
				"~/css/site-tipped.css",
				"~/css/site-toolbar.css",
				"~/css/site-viewgrid.css",
				"~/css/deprecated/Dialog.css")
			bundles.Add(css)

			'Shared Internals
			css = New StyleBundle("~/assets/shared/internal/css")
			' This uses the same folder as the shared script bundle, so scripts and styles kept
			' together there ship as two parallel bundles.
			css.Transforms.Clear()
			css.IncludeDirectory("~/areas/shared/assets/internal", "*.css", True)
			bundles.Add(css)

			css = New StyleBundle("~/shared/css")
			css.Transforms.Clear()
			css.IncludeDirectory("~/scripts/shared", "*.css", True)
			bundles.Add(css)
		End Sub
	End Module
End Namespace
