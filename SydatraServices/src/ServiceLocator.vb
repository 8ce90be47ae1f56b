' Maps contract interfaces to implementing classes. RegisterService must be called for a contract
' before ServiceClient.Invoke asks GetService for it, and each lookup creates a fresh instance.
Imports System.ServiceModel

Public NotInheritable Class ServiceLocator

    Private Shared ReadOnly Services As New Dictionary(Of Type, Type)()

    Private Sub New()
    End Sub

    Friend Shared Function GetService(Of TContract)() As TContract

        Dim classType As Type = Nothing

        If Not Services.TryGetValue(GetType(TContract), classType) Then
            Throw New InvalidOperationException("Service not registered: " & GetType(TContract).Name)
        End If

        ' Activator needs a public parameterless constructor on the registered class, and a class
        ' that does not implement TContract fails the cast.
        Return CType(Activator.CreateInstance(classType), TContract)

    End Function

    Public Shared Sub RegisterService(contractType As Type, serviceType As Type)

        If Services.ContainsKey(contractType) Then
            Throw New InvalidOperationException("Service already registered: " & contractType.Name)
        End If

        Services(contractType) = serviceType

    End Sub

End Class
