Imports System.Runtime.Serialization
Imports Sydatra.Services.Collections
Imports Sydatra.Services.Interfaces
Imports LorroZa.Services.Canvas

Namespace Queries
    ''' <summary>
    ''' Represents an operator.
    ''' </summary>
    <DataContract(Namespace:="http://schemas.vendor.example/v5.3.0/services", Name:="Operator")>
    Public NotInheritable Class OperatorDTO
        ''' <summary>
        ''' Gets or sets the ID of the operator.
        ''' </summary>
        <DataMember()> _
        Public Property Id As Integer

        ''' <summary>
        ''' Gets or sets the name of the operator.
        ''' </summary>
        <DataMember()> _
        Public Property Name As String

        ''' <summary>
        ''' Gets or sets whether this is a list operator.
        ''' </summary>
        <DataMember()> _
        Public Property IsListOperator As Boolean

        ''' <summary>
        ''' Gets or sets whether this is a null operator.
        ''' </summary>
        <DataMember()> _
        Public Property IsNullOperator As Boolean
    End Class

    ''' <summary>
    ''' Represents a function.
    ''' </summary>
    <DataContract(Namespace:="http://schemas.vendor.example/v5.3.0/services", Name:="Function")>
    Public NotInheritable Class FunctionDTO
        ''' <summary>
        ''' Gets or sets the ID of the function.
        ''' </summary>
        <DataMember()> _
        Public Property Id As String

        ''' <summary>
        ''' Gets or sets the name of the function.
        ''' </summary>
        <DataMember()> _
        Public Property Name As String

        ''' <summary>
        ''' Gets or sets the description of the function.
        ''' </summary>
        <DataMember()> _
        Public Property Description As String

        ''' <summary>
        ''' Gets or sets the return type of the function.
        ''' </summary>
        <DataMember()> _
        Public Property [ReturnType] As String

        ''' <summary>
        ''' Gets or sets the types for which this function is supported.
        ''' </summary>
        <DataMember()> _
        Public Property [SupportedTypes] As SupportedTypesDTO

        ''' <summary>
        ''' Represents the supported types for a function.
        ''' </summary>
        <CollectionDataContract(Namespace:="http://schemas.vendor.example/v5.3.0/services", ItemName:="Type")> _
        Public NotInheritable Class SupportedTypesDTO
            Inherits HashSet(Of String)

            ''' <summary>
            ''' Parameterless constructor for the collection contract, which serializes items as
            ''' "Type" elements. Being a HashSet, a repeated type name is stored once, and matching
            ''' is by the default string comparer, so differing case gives separate entries.
            ''' </summary>
            Public Sub New()
                MyBase.New()
            End Sub

            ''' <summary>
            ''' Duplicates collapse on the way in: {"Int", "Int", "Date"} yields two entries. A null
            ''' sequence makes the HashSet constructor throw ArgumentNullException.
            ''' </summary>
            Public Sub New(items As IEnumerable(Of String))
                MyBase.New(items)
            End Sub
        End Class
    End Class
End Namespace
