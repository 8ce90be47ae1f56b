Namespace Audit
    ''' <summary>
    ''' Represents an attribute that marks a property to be ignored for updates.
    ''' </summary>
    <AttributeUsage( AttributeTargets.Property,
                     Inherited:=True )>
    Public NotInheritable Class IgnoreUpdatesAttribute
        Inherits Attribute
    End Class
End Namespace
