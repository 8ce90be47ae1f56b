''' <summary>
''' A set of <see cref="Integer" /> flags of the possible <see cref="EntityBase" />  status value combinations.
''' </summary>
Public Enum EntityStatus
    ''' <summary>
    ''' It denotes active <see cref="EntityBase" /> element status.
    ''' </summary>
    Active = 1
    ''' <summary>
    ''' It denotes inactive <see cref="EntityBase" /> element status.
    ''' </summary>
    Inactive = 2
    ''' <summary>
    ''' It denotes <see cref="EntityBase" /> element in the Recycle Bin status.
    ''' </summary>
    RecycleBin = 2 ^ 2
    ''' <summary>
    ''' It denotes <see cref="EntityBase" /> element whose an ancestor has the Inactive status.
    ''' </summary>
    AncestorInactive = 2 ^ 3
    ''' <summary>
    ''' It denotes <see cref="EntityBase" /> element whose an ancestor is in the Recycle Bin status.
    ''' </summary>
    AncestorRecycleBin = 2 ^ 4
    ''' <summary>
    ''' The names the explorer checks: the entity's own inactive or Recycle Bin status, and the
    ''' one it takes from an ancestor.
    ''' </summary>
    InactiveAdmin = Inactive
    InactiveUser = AncestorInactive
    RecycleBinAdmin = RecycleBin
    RecycleBinUser = AncestorRecycleBin
    ' Other names that the callers use.
    Deleted = RecycleBin
    Purged = AncestorRecycleBin
    Obsolete = AncestorRecycleBin
    ImplicitlyInactive = AncestorInactive
    ParentInactive = AncestorInactive
End Enum
