Imports System.Reflection

''' <summary>
''' Allows an assembly to be flagged as a core assembly. The
''' information is gathered from the assembly hosted in the
''' GAC and presented to licensees via a <b>Software Product</b>.
'''
''' <para>You can mark as many assemblies as you like as core
''' assemblies. By default, the library assemblies hosted by
''' the Sydatra framework are flagged as core assemblies.</para>
''' </summary>
<AttributeUsage(AttributeTargets.Assembly)>
Public NotInheritable Class CoreAssemblyAttribute
    Inherits Attribute
End Class
