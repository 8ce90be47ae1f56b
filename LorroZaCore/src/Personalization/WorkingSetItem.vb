Imports System.Runtime.Serialization
Imports Sydatra.Core
Imports Sydatra.Logging
Imports LorroZa.Services

Namespace Personalization

    '----------------------------------------------------------------------------
    ' * WorkingSetItem
    '----------------------------------------------------------------------------

    ''' <summary>
    ''' Represents a WorkingSet item entry information object.
    ''' </summary>
    <DataContract([Namespace]:="http://schemas.garvira.com/v5.2/Core")>
    Public NotInheritable Class WorkingSetItem

        '.. Public Properties

        <DataMember(Order:=1)>
        Public Property Name As String

        ''' <summary>
        ''' Order fixes the serialized sequence, with Name first and Route second.
        ''' </summary>
        <DataMember(Order:=2)>
        Public Property Route As String

        '.. Constructors

        Protected Sub New()
            ' do nothing (required for serialization)
        End Sub

        ''' <summary>
        ''' Both values are stored as given, with no check for null or empty.
        ''' </summary>
        Public Sub New(name As String, route As String)
            Me.Name = name
            Me.Route = route
        End Sub

    End Class

End Namespace
