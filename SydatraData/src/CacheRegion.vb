''' <summary>
'''   Cache Regions
''' </summary>
''' <remarks>
''' These Cache Regions help to manage the caching.
''' if we change something in one of the regions we can clear all cache from an specific region
''' </remarks>
Public Enum CacheRegion

    ''' <summary>
    ''' Regions group cached data by lifetime so that one region can be cleared on its own.
    ''' </summary>
    ShortTerm

    MediumTerm

    LongTerm

    EntityLight

End Enum
