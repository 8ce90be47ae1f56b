''' <summary>
''' Marker attribute that holds no data and can be applied only to an assembly.
''' </summary>
<AttributeUsage(AttributeTargets.Assembly)> _
Public NotInheritable Class MappingAssemblyAttribute
    Inherits Attribute

    ' Constructors

    Public Sub New()
    End Sub

End Class
