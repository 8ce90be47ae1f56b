' Loads the signed-in user for ClientEnvironment.User by looking up
' ClientEnvironment.PrincipalName in the user service and mapping the returned data to User with
' AutoMapper. A service error yields Nothing instead of an exception.
Imports Sydatra.Client.Environment
Imports LorroZa.Services.Security
Imports Sydatra.Client
Imports AutoMapper

Public Class UserBinder : Inherits BoundProperty(Of User, UserBinder)


    Protected Overrides Function Bind() As User
        Dim user As User = Nothing

        ConfigureMapping()

        Dim serviceClient As IUserService = New UserServiceClient
        Dim response = serviceClient.LoadUserByName(ClientEnvironment.PrincipalName)
        If Not response.HasError Then
            user = Mapper.Map(Of User)(response.Data)
        End If
        Return user
    End Function

    Private Sub ConfigureMapping()
        ' Registered on every Bind call, before Mapper.Map needs it; ReverseMap also adds the
        ' mapping from User back to UserDTO.
        Mapper.CreateMap(Of UserDTO, User).IgnoreNonExistingMembers.ReverseMap()

    End Sub


End Class
