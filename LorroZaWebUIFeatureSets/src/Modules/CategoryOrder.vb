' Rewrites each micro editor's category so it starts with a hidden label holding the category's
' position in the constructor's list, padded to seven digits, so sorting the category text follows
' list order.
Imports LorroZa.Web.UI.FeatureSets.Editors
Imports LorroZa.Web.UI.FeatureSets.Engine
Imports System.Web.UI

Namespace Modules
Public Class CategoryOrder
    Inherits FeatureSetModule

    Private _categories As List(Of String)

    Public Sub New(ParamArray categories() As String)
        _categories = categories.ToList()
    End Sub

    Public Overrides Sub OnPrepareEditor(args As EditorEventArgs)

        Dim editor As MicroEditor = TryCast(args.EditorInfo.Editor, MicroEditor)
        If Not editor Is Nothing Then
            editor.Category = String.Format("<label style='display:none;'>{0}</label>{1}", GetOrder(editor.Category).ToString("0000000"), editor.Category)
        End If

    End Sub

    Private Function GetOrder(categoryName As String) As Integer

        Dim order As Integer = 0
        If _categories.Contains(categoryName) Then
            order = _categories.IndexOf(categoryName)
        Else
            ' Unlisted categories get 1000000. For example, the second listed category gives
            ' 0000001, while an unlisted one gives 1000000 and sorts after all listed ones.
            order = 1000000
        End If
        Return order

    End Function

End Class
End Namespace
