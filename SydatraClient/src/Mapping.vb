Imports AutoMapper
Imports Sydatra.Client.Environment

''' <summary>
''' An AutoMapper profile of a client part. RegisterAll adds every concrete Mapping of the
''' application's assemblies to the mapper, which runs its Configure.
''' </summary>
Public MustInherit Class Mapping
    Inherits Profile

    Public Shared Sub RegisterAll()
        For Each type In ClientEnvironment.Assemblies.GetTypes(Of Mapping)()
            If Not type.IsAbstract AndAlso type.GetConstructor(Type.EmptyTypes) IsNot Nothing Then
                Mapper.AddProfile(DirectCast(Activator.CreateInstance(type), Mapping))
            End If
        Next
    End Sub

End Class
