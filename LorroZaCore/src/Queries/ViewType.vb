Namespace Queries
	
	''' <summary>
	''' Represents the various types of saved views that correspond
	''' to application features.
	''' </summary>
    Public Enum ViewType
        ''' <summary>
        ''' Values are explicit and skip 2, so member order does not change them.
        ''' </summary>
        BuiltIn = 1
        Management = 3
        System = 4
        Source = 5
        User = 6
        ' Other names that the callers use.
        Entity = Management
        Report = 2
        [Default] = Source
        Standard = User
    End Enum

End Namespace
