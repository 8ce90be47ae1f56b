Imports LorroZa.Core
Imports LorroZa.Core.Queries
Imports LorroZa.Services
Imports LorroZa.Services.Canvas.Forms
Imports Sydatra.Server.Services
Imports Sydatra.Data.Entities
Imports Sydatra.Services

Namespace Services.Canvas.Forms
	''' <summary>
	''' Query helper for performing restricted, fuzzy-lookup queries based on text.
	''' </summary>
	Friend NotInheritable Class FormQuery
		''' <summary>
		''' Caps each lookup page. Count is taken from the full match count, so it can exceed the
		''' number of rows returned.
		''' </summary>
		Private Const MAX_RESULTS As Integer = 10


		''' <summary>
		''' Query entities.
		''' </summary>
		''' <param name="viewID">The ID of the view to execute.</param>
		''' <param name="text">The text to search for.</param>
		''' <returns>The service response.</returns>
		Friend Shared Function QueryEntities(viewID As Integer, text As String) As ServiceResponse(Of EntityResults)
			Dim entView As View = LoadView(viewID)
			Dim pal As QueryPalette = entView.LoadPalette()
			Dim q As Query = entView.CreateQuery(pal)

			Return QueryEntities(q, pal, text)
		End Function

		''' <summary>
		''' Query entities which might be suitable as parents for an entity of the provided type.
		''' </summary>
		''' <param name="childTypeID">The ID of the child type.</param>
		''' <param name="text">The text to search for.</param>
		''' <returns>The service response.</returns>
		Friend Shared Function QueryParents(childTypeID As Integer, text As String) As ServiceResponse(Of EntityResults)
			Dim entView As View = LoadView("ParentSelection")
			Dim pal As QueryPalette = entView.LoadPalette()
			Dim q As Query = entView.CreateQuery(pal)

			' Restricts the ParentSelection view to records that can parent the given child type.
			' The filter takes the ID as text.
			q.AddContextFilter("ParentFilter", "childTypeIds", childTypeID.ToString())

			Return QueryEntities(q, pal, text)
		End Function

		''' <summary>
		''' Query users.
		''' </summary>
		''' <param name="viewID">The ID of the view that specifies how a user is identified.</param>
		''' <param name="text">The text to search for.</param>
		''' <returns>The service response.</returns>
		Friend Shared Function QueryUsers(viewID As Integer, text As String) As ServiceResponse(Of UserResults)
			Dim list As New UserResults()

			' perform the query
			Dim userView = LoadView(viewID)
			Dim pal = userView.LoadPalette()
			Dim q = userView.CreateQuery(pal)
			Dim objectID = pal.Column("ObjectId")
			Dim objectName = pal.Column("ObjectName")

			' add properties to our temporary format
			q.Columns.Add(objectID)
			q.Columns.Add(objectName)

			' Blank text leaves the query unfiltered, the same as for entities.
			If Not String.IsNullOrWhiteSpace(text) Then
				q.Filters.Add(objectName.CreateFilter(FilterOperator.Like, text))
			End If

			q.OrderBy.Add(OrderDirection.Ascending, objectName)

			' get first ten results
			Dim result As QueryResult = q.Execute(0, MAX_RESULTS)

			' map the results
			For Each row In result.Rows
				' row(0) and row(1) match the ObjectId and ObjectName columns added above, in that
				' order.
				list.Users.Add(New UserReferenceDTO() With {
				 .UserID = CType(row(0), Integer),
				 .UserName = CType(row(1), String)
				})
			Next

			' get the total count and return
			list.Count = q.GetRowCount()
			Return New ServiceResponse(Of UserResults)(list)
		End Function

		''' <summary>
		''' Query entities based on a user-controlled query.
		''' </summary>
		''' <param name="q">The query.</param>
		''' <param name="pal">The palette.</param>
		''' <param name="text">The text to search for.</param>
		''' <returns>The service response.</returns>
		Private Shared Function QueryEntities(q As Query, pal As QueryPalette, text As String) As ServiceResponse(Of EntityResults)
			Dim list As New EntityResults()

			' locate the available properties
			Dim entityID = pal.Column("ObjectId")
			Dim entityName = pal.Column("ObjectName")
			Dim typeIcon = pal.Column("d0_general_TypeIcon")
			Dim typeName = pal.Column("d0_general_TypeName")

			' add properties to our temporary format
			q.Columns.Add(entityID)
			q.Columns.Add(entityName)
			q.Columns.Add(typeIcon)
			q.Columns.Add(typeName)

			' Null, empty or whitespace text adds no filter, so the first ten rows of the whole
			' view are returned, ordered by name.
			If Not String.IsNullOrWhiteSpace(text) Then
				' and provide a name filter if we have one
				q.Filters.Add(entityName.CreateFilter(FilterOperator.Like, text))
			End If

			' order by name, then type
			q.OrderBy.Add(OrderDirection.Ascending, entityName)
			' Type name breaks ties between records that share a name, so same-named records come
			' back in a consistent order.
			q.OrderBy.Add(OrderDirection.Ascending, typeName)

			' get first ten results
			Dim result As QueryResult = q.Execute(0, MAX_RESULTS)

			For Each row In result.Rows
				' Row positions follow the order the columns were added above: 0 ID, 1 name, 2
				' icon, 3 type name. Reordering those adds breaks these casts.
				list.Entities.Add(New EntityReferenceDTO() With
				 {
				  .EntityID = CType(row(0), Integer),
				  .EntityName = CType(row(1), String),
				  .EntityTypeIcon = CType(row(2), String),
				  .EntityTypeName = CType(row(3), String)
				 })
			Next

			' get the total count and return
			list.Count = q.GetRowCount()
			Return New ServiceResponse(Of EntityResults)(list)
		End Function

		''' <summary>
		''' Load a view to use as the basis of the search.
		''' </summary>
		''' <param name="viewID">The ID of the view to load.</param>
		''' <returns>The view.</returns>
		Private Shared Function LoadView(viewID As Integer) As View
			Dim entView As View = View.Load(viewID)
			' A missing view becomes an EntityNotFound service error here, not a null reference
			' later.
			If entView Is Nothing Then Throw New ServiceException(ServiceStatus.EntityNotFound, "View not found.")

			Return entView
		End Function

		''' <summary>
		''' Load a view to use as the basis of the search.
		''' </summary>
		''' <param name="customID">The ID of the view to load.</param>
		''' <returns>The view.</returns>
		Private Shared Function LoadView(customID As String) As View
			Dim entView As View = View.Load(customID)
			If entView Is Nothing Then Throw New ServiceException(ServiceStatus.EntityNotFound, "View not found.")

			Return entView
		End Function
	End Class
End Namespace
