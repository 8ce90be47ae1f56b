' Builds and serves the administration tile catalogue. A lazily created, shared list of seven
' ModuleTileGroup objects fixes which tile types appear and in what group order. GetTiles,
' GetActiveTiles and GetGroupedActiveTiles all walk those same cached groups, calling Populate or
' Activate on each group before reading its Tiles. GetAllModules and GetScriptDictionary work
' apart from the groups: they find every concrete ModuleTile type through reflection and create
' fresh instances on each call.
Imports Sydatra.Client.Environment

Namespace Tiles
	Public Class ModuleTileManager

		#Region " Static Members "

		''' <summary>
		''' Shared by all callers; it stays Nothing until EnsureList first fills it.
		''' </summary>
		Private Shared _list As List(Of ModuleTileGroup)
		Private Shared ReadOnly _listLock As New Object()

		Private Shared ReadOnly Property List As List(Of ModuleTileGroup)
			Get
				' Every read goes through EnsureList and so takes the lock, even after the list
				' exists.
				EnsureList()

				Return _list
			End Get
		End Property

		Public Shared Function GetAllModules() As List(Of ModuleTile)
			Dim modules As New List(Of ModuleTile)
			Dim item As ModuleTile = Nothing

			For Each moduleType As Type In ClientEnvironment.Assemblies.GetTypes(Of ModuleTile)
				If Not moduleType.IsAbstract Then
					' Activator.CreateInstance is called without arguments, so each concrete type
					' needs a public parameterless constructor; these instances are separate from
					' the cached group tiles.
					item = TryCast(Activator.CreateInstance(moduleType), ModuleTile)
					If item IsNot Nothing Then
						modules.Add(item)
					End If
				End If
			Next

			Return modules
		End Function

		Public Shared Function GetTiles() As List(Of ModuleTile)
			Dim tiles As New List(Of ModuleTile)

			' Populate runs on each cached group before its Tiles are read, in group order, so the
			' result starts with the Data Model group's tiles and ends with the System group's.
			For Each group As ModuleTileGroup In List
				group.Populate()
				For Each item As ModuleTile In group.Tiles
					tiles.Add(item)
				Next
			Next

			Return tiles
		End Function

		Public Shared Function GetActiveTiles() As List(Of ModuleTile)
			Dim tiles As New List(Of ModuleTile)

			For Each group As ModuleTileGroup In List
				' Same walk as GetTiles, but it calls Activate instead of Populate.
				group.Activate()
				For Each item As ModuleTile In group.Tiles
					tiles.Add(item)
				Next
			Next

			Return tiles
		End Function

		Public Shared Function GetGroupedActiveTiles() As List(Of ModuleTileGroup)
			For Each group As ModuleTileGroup In List
				group.Activate()
			Next

			' Returns the cached list itself, not a copy, so any change a caller makes to it shows
			' up in every later call.
			Return List
		End Function

		Public Shared Function GetScriptDictionary() As Dictionary(Of String, ModuleScript)
			Dim dictionary As New Dictionary(Of String, ModuleScript)

			For Each tile As ModuleTile In GetAllModules()
				For Each script As ModuleScript In tile.ModuleScripts
					' Keys are script routes. Dictionary.Add throws ArgumentException on a
					' repeated key, so two ModuleScripts with the same Route, from one tile or
					' from two, make the whole call fail.
					dictionary.Add(script.Route, script)
				Next
			Next

			Return dictionary
		End Function

		Private Shared Sub EnsureList()
			' The lock makes concurrent first callers build the list only once; it covers
			' construction only, and Populate and Activate later run outside it.
			SyncLock _listLock
			If _list Is Nothing Then
				_list = New List(Of ModuleTileGroup)

				' The group and type order below is the order the tile methods traverse; a tile
				' type left out here, such as OverviewTile, never appears in grouped results.
				_list.Add(New ModuleTileGroup("Data Model",
																			New Type() {
																				GetType(PropertyDataTile),
																				GetType(ListDataTile),
																				GetType(SelectionListsTile)
																			}
																	)
									)

				_list.Add(New ModuleTileGroup("Object Model",
																			New Type() {
																				GetType(EntityTypesTile),
																				GetType(EntityTypeRelationshipsTile),
																				GetType(DocumentTypesTile),
																				GetType(ProcessesTile)
																			}
																	)
									)

				_list.Add(New ModuleTileGroup("Behaviors",
																			New Type() {
																				GetType(RuleSetsTile),
																				GetType(TagsTile),
																				GetType(TagExpressionsTile),
																				GetType(SystemVariablesTile),
																				GetType(ScheduledJobsTile)
																			}
																	)
									)

				_list.Add(New ModuleTileGroup("Entities",
																			New Type() {
																				GetType(EntityManagementTile),
																				GetType(DataLoadTile),
																				GetType(RecycleBinTile)
																			}
																	)
									)

				_list.Add(New ModuleTileGroup("Views and Reports",
																			New Type() {
																				GetType(ViewPublisherTile),
																				GetType(InsightsTile),
																				GetType(ReportsTile),
																				GetType(ResourcesTile)
																			}
																	)
									)

				_list.Add(New ModuleTileGroup("Users and Groups",
																			New Type() {
																				GetType(UsersTile),
																				GetType(GroupsTile),
																				GetType(ActiveDirectoryTile)
																			}
																	)
									)

				_list.Add(New ModuleTileGroup("System",
																			New Type() {
																				GetType(SystemSettingsTile),
																				GetType(ThemesTile),
																				GetType(LicenseManagerTile),
																				GetType(PluginsTile),
																				GetType(MaintenanceModeTile),
																				GetType(MailTile),
																				GetType(EventLogTile)
																			}
																	)
									)
			End If
			End SyncLock
		End Sub

		#End Region

	End Class
End Namespace
