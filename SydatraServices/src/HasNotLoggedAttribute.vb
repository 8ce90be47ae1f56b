'''
''' Identifies a class with members that should
''' not be logged. By default, logging always occurs.
'''
<AttributeUsage(AttributeTargets.Class, Inherited:=True, AllowMultiple:=False)>
Public NotInheritable Class HasNotLoggedAttribute : Inherits Attribute

End Class

'''
''' Identifies a member that should not be logged.
''' By default, logging always occurs.
'''
<AttributeUsage(AttributeTargets.Property Or
   AttributeTargets.Parameter, Inherited:=True, AllowMultiple:=False)>
Public NotInheritable Class NotLoggedAttribute : Inherits Attribute

End Class
