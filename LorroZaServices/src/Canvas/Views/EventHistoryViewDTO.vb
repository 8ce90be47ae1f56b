' Element for an event history view: an entity ID marked Dynamic, a scope, a nullable view ID, a
' view state string and context filters, serialized under the contract name EventHistoryView.
Imports System.Runtime.Serialization
Imports Sydatra.Services

Namespace Canvas.Views
    <DataContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services", Name:="EventHistoryView")>
    Public NotInheritable Class EventHistoryViewDTO
        Inherits ElementDTO

        <DataMember()>
        <Dynamic()>
        Public Property EntityID As Integer?

        <DataMember()>
        Public Property Scope As ElementContextScope

        <DataMember()>
        Public Property ViewID As Integer?

        <DataMember()>
        Public Property ViewStateID As String

        <DataMember()>
        Public Property ContextFilters As ContextFilterCollection

        ''' <summary>
        ''' IsDestroyable is always True for this element type.
        ''' </summary>
        Public Overrides ReadOnly Property IsDestroyable As Boolean
            Get
                Return True
            End Get
        End Property

    End Class
End Namespace
