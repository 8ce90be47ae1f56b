' Data contract for one variable with an ID, name, description, source, optional system variable
' link, nullability flag, type, and both a string local value and an object value.
Imports System.Runtime.Serialization
Imports Variable = LorroZa.Services.Variables
Namespace Canvas
    <DataContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services")>
    Public NotInheritable Class CanvasVariableDTO

        <DataMember()>
        Public Property ID As Guid

        <DataMember()>
        Public Property Name As String

        <DataMember()>
        Public Property Description As String

        <DataMember()>
        Public Property Source As VariableSource

        <DataMember()>
        Public Property SystemVariableID As Guid?

        <DataMember()>
        Public Property SystemVariableName As String

        <DataMember()>
        Public Property IsNullable As Boolean

        <DataMember()>
        Public Property LocalValue As String

        ''' <summary>
        ''' Variable is an import alias for the LorroZa.Services.Variables namespace.
        ''' </summary>
        <DataMember()>
        Public Property Type As Variable.VariableType

        ''' <summary>
        ''' Declared as Object, so a stored value whose runtime type is neither primitive nor
        ''' registered as a known type makes data contract serialization fail.
        ''' </summary>
        <DataMember()>
        Public Property Value As Object

    End Class
End Namespace
