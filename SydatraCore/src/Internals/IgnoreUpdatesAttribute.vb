' Marks a property whose changes alone do not make an update auditable.
Namespace Internals
   <AttributeUsage(AttributeTargets.Property)>
   Public NotInheritable Class IgnoreUpdatesAttribute
      Inherits Attribute

   End Class
End Namespace
