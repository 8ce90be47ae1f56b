' Lists the kinds of chart series; values start at one, so Pie is 5.
Namespace Charts


    Public Enum SeriesType
        Area = 1
        Bar
        Column
        Line
        Pie
    End Enum

End Namespace
