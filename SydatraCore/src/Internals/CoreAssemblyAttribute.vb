' Marker attribute with no members that can be applied only to assemblies.
Imports System.Reflection

Namespace Internals
<AttributeUsage (AttributeTargets.Assembly)>
Public NotInheritable Class CoreAssemblyAttribute
  Inherits Attribute
End Class
End Namespace
