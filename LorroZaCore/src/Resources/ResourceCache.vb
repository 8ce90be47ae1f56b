' Remembers resources loaded by path for the life of one instance, loading misses through
' Resource.LoadByPath.
Namespace Resources
Public NotInheritable Class ResourceCache
	Private ReadOnly PathMap As Dictionary(Of String, Resource)
	
	Public Sub New()
		Me.PathMap = New Dictionary(Of String, Resource)
	End Sub
	
	Public Function GetResource(ByVal path As String, ByVal validate As Func(Of Resource, Boolean)) As Resource
		Dim resource As Resource = Nothing
		If Not Me.PathMap.TryGetValue(path, resource) Then
			resource = Resource.LoadByPath(path)
			' validate may receive Nothing for an unknown path. Only accepted, non-null results
			' are stored; rejected ones are still returned but are looked up again on the next
			' call.
			If (validate.Invoke(resource)) Then
				If (resource IsNot Nothing) Then
					Me.PathMap(path) = resource
				End If
			End If
		End If
		Return resource
	End Function
End Class
End Namespace
