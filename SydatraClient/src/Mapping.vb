Imports AutoMapper
Imports Sydatra.Client.Environment

''' <summary>
''' An AutoMapper profile of a client part. RegisterAll adds every concrete Mapping of the
''' application's assemblies to the mapper, which runs its Configure.
''' </summary>
Public MustInherit Class Mapping
    Inherits Profile

    Public Shared Sub RegisterAll()
        ' A map that includes a base map (IncludeBase) takes the base map's members as they stand when it is
        ' made, so the profiles of an assembly come after those of the assemblies it references.
        Dim all = ClientEnvironment.Assemblies.All.GroupBy(Function(a) a.GetName().Name).ToDictionary(Function(g) g.Key, Function(g) g.First())
        Dim depths As New Dictionary(Of String, Integer)
        For Each type In ClientEnvironment.Assemblies.GetTypes(Of Mapping)().OrderBy(Function(t) Depth(t.Assembly.GetName().Name, all, depths))
            If Not type.IsAbstract AndAlso type.GetConstructor(Type.EmptyTypes) IsNot Nothing Then
                Mapper.AddProfile(DirectCast(Activator.CreateInstance(type), Mapping))
            End If
        Next
    End Sub

    ''' <summary>
    ''' How deep the named assembly stands among the application's assemblies: one more than the deepest that it references.
    ''' </summary>
    Private Shared Function Depth(name As String, all As Dictionary(Of String, Reflection.Assembly), depths As Dictionary(Of String, Integer)) As Integer
        Dim result As Integer
        If depths.TryGetValue(name, result) Then Return result
        depths(name) = 0
        Dim asm As Reflection.Assembly = Nothing
        If all.TryGetValue(name, asm) Then
            For Each reference In asm.GetReferencedAssemblies()
                result = Math.Max(result, Depth(reference.Name, all, depths) + 1)
            Next
        End If
        depths(name) = result
        Return result
    End Function

End Class
