Imports System.Web.Mvc
Imports LorroZa.Client.Shared.Web.Filters
Imports LorroZa.Core.Explorer
Imports LorroZa.Models.ExplorerModel
Imports LorroZa.Core
Imports Sydatra.Core.Internals

<IgnoreLicenseCheck, AuthorizeAdministrator>
Public Class ExplorerModelController
	Inherits HubAreaController

#Region "Actions"

	''' <summary>
	''' Returns child folders as tree nodes. When folderId is given, the nodes are the children of
	''' that folder and entityTypeId is not used; otherwise they are the folders directly under the
	''' entity type.
	''' </summary>
	Function GetFolders(ByVal entityTypeId As Integer, Optional ByVal folderId As Integer? = Nothing) As ActionResult

		Dim items As List(Of ExplorerModelTreeNode) = Nothing
		If folderId IsNot Nothing Then
			items = (From item In ExplorerModelHelper.GetChildFolders(ExplorerFolder.Load(folderId.Value)) Select New ExplorerModelTreeNode(item)).ToList
		Else
			items = (From item In ExplorerModelHelper.GetChildFolders(EntityType.Load(entityTypeId)) Select New ExplorerModelTreeNode(item)).ToList
		End If
		Return JsonNet(items)

	End Function

#End Region

End Class
