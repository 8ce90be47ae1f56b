' Bit flags that classify query columns; single-bit categories are Or-ed into grouped categories,
' which are tested with And.
Namespace Queries
	
	<Flags()> _
	Public Enum ColumnCategory
        None = 0

        ' non-dictionary types
        [Process] = 2 ^ 1 ' for process stage columns
        ''' <summary>
        ''' Each base member is its own power of two, e.g. ListLabel = 4, so combined values never
        ''' overlap.
        ''' </summary>
        [ListLabel] = 2 ^ 2
        [ListValue] = 2 ^ 3
        [MultiSelect] = 2 ^ 4
        [EntityObject] = 2 ^ 5
        [UserObject] = 2 ^ 6

        ' non-CoreDataDictionary types
        [General] = 2 ^ 8
        [DataColumn] = 2 ^ 9
        [MultiLabels] = 2 ^ 10
        [UserColumn] = 2 ^ 11

        ' combined types
        [Common] = [Process] _
            Or [ListLabel] _
            Or [General] _
            Or [DataColumn] _
            Or [MultiLabels] _
            Or [UserColumn]

        ' reference categories
        [SSL] = [ListLabel] Or [ListValue]
        ''' <summary>
        ''' MultiSelect 16 Or MultiLabels 1024 gives 1040.
        ''' </summary>
        [MSL] = [MultiSelect] Or [MultiLabels]
        [Reference] = [EntityObject] Or [UserObject]

        ' back compat
        Legacy = UserColumn Or [General] Or [DataColumn] Or [MultiLabels]

    End Enum
End Namespace
