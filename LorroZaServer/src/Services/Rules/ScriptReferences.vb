' Builds reference data for rule scripts by combining the script reference cache with scripts
' loaded from storage; any script ID that fails to load is skipped. GetReferences merges the
' cached references of several scripts into one de-duplicated, sorted summary. GetCanvasTree
' groups every canvas reference by type, then document, then optional element, with the script as
' the leaf. GetScriptTree starts from the root scripts and recursively nests, under each node, the
' scripts that GetReferencesToScripts returns for it.
Imports Sydatra.Data.Entities
Imports Sydatra.Services.Collections
Imports LorroZa.Core
Imports LorroZa.Core.Rules
Imports LorroZa.Services.Canvas
Imports LorroZa.Services.Rules

Namespace Services.Rules
	''' <summary>
	''' Methods for getting script references.
	''' </summary>
	Friend NotInheritable Class ScriptReferences

		Friend Shared Function GetReferences(ByVal scriptIDs As GuidCollection) As ScriptReferencesDTO
			Dim list As New ScriptReferencesDTO
			Dim documentCanvas As New Dictionary(Of Guid, CanvasReferenceDTO)
			Dim elementCanvas As New Dictionary(Of Guid, CanvasReferenceDTO)
			Dim fromScripts As New Dictionary(Of Guid, ScriptReferenceDTO)
			Dim toScripts As New Dictionary(Of Guid, ScriptReferenceDTO)

			' Copying into a HashSet drops duplicate IDs, so a script requested twice does not add
			' its ID twice to any ScriptIDs list.
			For Each scriptID As Guid In New HashSet(Of Guid)(scriptIDs)
				If RuleScript.Load(scriptID) IsNot Nothing Then
					For Each canvasRef As CanvasReferenceDTO In ScriptReferenceCache.Instance.GetReferencesFromCanvas(scriptID)
						Dim entry As CanvasReferenceDTO = Nothing

						' Canvas references are de-duplicated by element ID when one is present,
						' and otherwise by document ID, using separate dictionaries. The first
						' reference seen for a key is kept, so two scripts on the same element
						' yield one entry.
						If canvasRef.ElementID.HasValue Then
							If Not elementCanvas.TryGetValue(canvasRef.ElementID.Value, entry) Then
								list.FromCanvas.Add(canvasRef)
								elementCanvas.Add(canvasRef.ElementID.Value, canvasRef)
							End If
						Else
							If Not documentCanvas.TryGetValue(canvasRef.DocumentID, entry) Then
								list.FromCanvas.Add(canvasRef)
								documentCanvas.Add(canvasRef.DocumentID, canvasRef)
							End If
						End If
					Next

					For Each script As ScriptReferenceDTO In ScriptReferenceCache.Instance.GetReferencesFromScripts(scriptID)
						Dim fromScript As ScriptReferenceDTO = Nothing

						' Each related script appears once, and its ScriptIDs collects the
						' requested scripts it was found for. For example, if X is returned for
						' both A and B, the result holds one X entry with ScriptIDs {A, B}.
						If Not fromScripts.TryGetValue(script.ID, fromScript) Then
							fromScript = New ScriptReferenceDTO With {
								.ID = script.ID,
								.Category = script.Category,
								.Name = script.Name,
								.ScriptIDs = New GuidCollection}
							list.FromScripts.Add(fromScript)
							fromScripts.Add(fromScript.ID, fromScript)
						End If

						fromScript.ScriptIDs.Add(scriptID)
					Next

					For Each script As ScriptReferenceDTO In ScriptReferenceCache.Instance.GetReferencesToScripts(scriptID)
						Dim toScript As ScriptReferenceDTO = Nothing

						If Not toScripts.TryGetValue(script.ID, toScript) Then
							toScript = New ScriptReferenceDTO With {
								.ID = script.ID,
								.Category = script.Category,
								.Name = script.Name,
								.ScriptIDs = New GuidCollection}
							list.ToScripts.Add(toScript)
							toScripts.Add(toScript.ID, toScript)
						End If

						toScript.ScriptIDs.Add(scriptID)
					Next
				End If
			Next

			' FromCanvas is replaced by a new collection ordered by form name and then by type,
			' while both script lists are sorted in place by name.
			list.FromCanvas = New CanvasReferenceCollection(list.FromCanvas.OrderBy(Function(c) c.FormName).ThenBy(Function(c) c.Type))
			list.FromScripts.Sort(Function(a, b) a.Name.CompareTo(b.Name))
			list.ToScripts.Sort(Function(a, b) a.Name.CompareTo(b.Name))

			Return list
		End Function

		Friend Shared Function GetCanvasTree() As ReferenceTreeNodeCollection
			Dim nodeTypes As New Dictionary(Of Integer, ReferenceTreeNodeDTO)
			Dim documents As New Dictionary(Of Guid, ReferenceTreeNodeDTO)
			Dim list As New ReferenceTreeNodeCollection

			For Each canvasRef As CanvasReference In RuleScript.GetCanvasReferences()
				Dim script As RuleScript = RuleScript.Load(canvasRef.ScriptID)

				If script IsNot Nothing Then
					Dim node As ReferenceTreeNodeDTO = Nothing
					' There is one top-level node per TypeID. Documents are keyed by DocumentID
					' alone, so a document is attached under the type node of the first reference
					' seen for it.
					If Not nodeTypes.TryGetValue(canvasRef.TypeID, node) Then
						node = New ReferenceTreeNodeDTO With {
							.ID = canvasRef.TypeID.ToString(),
							.Name = canvasRef.TypeName,
							.Type = GetNodeType(canvasRef)}
						nodeTypes(canvasRef.TypeID) = node
						list.Add(node)
					End If

					Dim document As ReferenceTreeNodeDTO = Nothing
					If Not documents.TryGetValue(canvasRef.DocumentID, document) Then
						document = New ReferenceTreeNodeDTO With {
							.ID = canvasRef.DocumentID.ToString(),
							.Name = canvasRef.FormName,
							.Type = "canvas"}
						documents(canvasRef.DocumentID) = document
						node.Children.Add(document)
					End If

					Dim element = document
					' Element nodes are not de-duplicated, so each reference that has an element
					' creates its own element node under the document.
					If canvasRef.ElementID IsNot Nothing Then
						Dim e As New ReferenceTreeNodeDTO With {
							.ID = canvasRef.ElementID.ToString(),
							.Name = canvasRef.ElementType,
							.Type = "element"}
						document.Children.Add(e)
						element = e
					End If

					' The script leaf goes under the element node when there is one, and otherwise
					' directly under the document node.
					Dim s As New ReferenceTreeNodeDTO With {
						.ID = canvasRef.ScriptID.ToString(),
						.Name = script.Name,
						.Type = "script"}
					element.Children.Add(s)
				End If
			Next

			Return list
		End Function

		Friend Shared Function GetScriptTree() As ReferenceTreeNodeCollection
			Dim list As New ReferenceTreeNodeCollection

			For Each script As RuleScript In RuleScript.ListRoots()
				AddScriptNodes(script, list)
			Next

			Return list
		End Function

		''' <summary>
		''' The node's children are filled through recursion before the node is added to the
		''' caller's collection, so each subtree is complete when it is attached.
		''' </summary>
		Private Shared Sub AddScriptNodes(parent As RuleScript, nodes As ReferenceTreeNodeCollection)
			Dim node As New ReferenceTreeNodeDTO With {
				.ID = parent.Id.ToString(),
				.Name = parent.Name,
				.Category = parent.Category,
				.Type = "script"}

			For Each refScript As ScriptReferenceDTO In ScriptReferenceCache.Instance.GetReferencesToScripts(parent.Id)
				Dim script = RuleScript.Load(refScript.ID)

				If script IsNot Nothing Then
					AddScriptNodes(script, node.Children)
				End If
			Next

			nodes.Add(node)
		End Sub

		''' <summary>
		''' This maps the canvas kind to the node's type tag; any CanvasType other than Global or
		''' Type becomes "entityType".
		''' </summary>
		Private Shared Function GetNodeType(ByVal ref As CanvasReference) As String
			Select Case ref.CanvasType
				Case CanvasType.[Global]
					Return "global"
				Case CanvasType.Type
					Return "documentType"
				Case Else
					Return "entityType"
			End Select
		End Function
	End Class
End Namespace
