' Marker attribute with no members that can only be applied to assemblies.
Namespace Canvas
    <AttributeUsage(AttributeTargets.Assembly)>
    Public NotInheritable Class CanvasServiceAssemblyAttribute
        Inherits Attribute

    End Class
End Namespace
