' Builds the editor's client start-up data as a hand-assembled JSON string: the object's group
' names plus one entry per feature that has a script. Each entry carries the feature's id, its
' script, a selector scoping it inside the editor and its serialized init data.
Imports LorroZa.Core
Imports System.Runtime.CompilerServices
Imports System.Text
Imports System.Web.Mvc
Imports System.Web.Script.Serialization
Imports LorroZa.Core.Explorer
Imports Sydatra.Client.Extensions
Imports Newtonsoft.Json

Namespace Common
	Public Module FeatureExtensions

	    <Extension()>
	    Public Function InitDataForFeaturedObjectEditor(ByVal html As HtmlHelper, ByVal editorSelector As String, ByVal editor As FeaturedObjectEditor) As String
	        Dim ret = New StringBuilder()
            ret.Append("{")
            ret.AppendFormat("""groups"": {0}, ", New JavaScriptSerializer().Serialize(editor.FeaturedObject.Groups.Select(Function(item) item.Name).ToList()))
            ret.AppendFormat("""features"": [{0}]", InitDataForFeature(editorSelector, editor))
            ret.Append("}")
            Return ret.ToString()
        End Function
		
		Private Function InitDataForFeature(ByVal editorSelector As String, ByVal editor As FeaturedObjectEditor) As String
			Dim ret As New StringBuilder()
			Dim init = editor.FeaturedObject.Features.Where(Function(item) item.FeatureScript IsNot Nothing).ToList()
            For Each feat In init
			    ' A comma goes before every entry except the first.
			    If (init.IndexOf(feat) > 0) Then
			        ret.Append(",")
			    End If
                ret.Append("{")
	            ret.AppendFormat("""id"": ""{0}"", ", feat.FeatureID.CamelCase())
	            ' The value is written without quotes, so it is emitted as a script expression
	            ' rather than a string.
	            ret.AppendFormat("""type"": {0}, ", feat.FeatureScript)
                ' For example, editorSelector "#editor", id "Notes" and type "Memo" give "#editor
                ' [data-id=Notes][data-role=Memo]".
                ret.AppendFormat("""selector"": ""{0} [data-id={1}][data-role={2}]"", ", editorSelector, feat.FeatureID, feat.FeatureType)
                ret.AppendFormat("""data"":{0}", New JavaScriptSerializer().Serialize(feat.GetClientInitData()))
                ret.Append("}")
            Next
	        Return ret.ToString()
        End Function
	End Module
End Namespace
