'''
''' Attaches to an assembly to establish
''' some contextual information about every
''' class within the assembly being a Service.
'''
<AttributeUsage(AttributeTargets.Assembly)>
Public NotInheritable Class ServiceAssemblyAttribute : Inherits Attribute

	'''
	''' Controls the precedence of services from
	''' multiple assemblies. When multiple services
	''' are registered, the server will invoke the
	''' one with the higest order. Default is zero.
	'''
	Public Property Order As Integer

	'''
	''' Determines if the assembly should be loaded
	''' by the server.
	'''
	Public Property Server As Boolean

End Class
