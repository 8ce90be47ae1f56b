' Marker attribute with no members, allowed only on properties.
Namespace Canvas

    <AttributeUsage(AttributeTargets.Property)>
    Public NotInheritable Class DynamicAttribute

        Inherits Attribute

    End Class

End Namespace
