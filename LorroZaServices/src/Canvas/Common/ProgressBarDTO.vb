' Defines a serializable progress-bar element that carries a label with current and maximum
' decimal values, and reports itself as not creatable.
Imports System.Runtime.Serialization

Imports Sydatra.Services

Namespace Canvas.Common

''' <summary>
''' Serializers see this type under the contract name "ProgressBar", not the class name.
''' </summary>
<DataContract(Namespace:="http://schemas.vendor.example/v5.3.0/services", Name:="ProgressBar")>
Public NotInheritable Class ProgressBarDTO
    Inherits ElementDTO
    
    <DataMember()>
    Public Property Label As String
    
    <DataMember()>
    Public Property CurrentValue As Decimal
    
    <DataMember()>
    Public Property MaximumValue As Decimal
    
    Public Overrides ReadOnly Property IsCreatable As Boolean
        Get
            ' Overrides the inherited flag so this element always reports itself as not creatable.
            Return False
        End Get
    End Property 

End Class

End Namespace
