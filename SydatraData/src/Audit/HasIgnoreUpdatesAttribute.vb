Namespace Audit
    ''' <summary>
    ''' Represents an attribute that marks a class to be ignored for updates.
    ''' </summary>
    <AttributeUsage( AttributeTargets.Class,
                     Inherited:=True )>
    Public NotInheritable Class HasIgnoreUpdatesAttribute
        Inherits Attribute
    End Class
End Namespace
