' Filter with a string ID and parameters serialized under the member name Parameters.
Imports System.Runtime.Serialization
Imports LorroZa.Services.Utils

Namespace Canvas.Views
    <DataContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services")>
    Public NotInheritable Class ContextFilterDTO

        <DataMember()>
        Public Property ID As String

        <DataMember([Name]:="Parameters")>
        Public Property Params As ContextFilterParameters

        Public Sub New()
            ' Newly constructed filters get an empty case-insensitive dictionary; deserialized
            ' ones skip constructors, so Params comes only from the message.
            [Params] = New ContextFilterParameters()
        End Sub
    End Class

End Namespace
