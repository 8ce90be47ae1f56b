Imports System.Runtime.CompilerServices

''' <summary>
''' The view-state id of the view whose custom id the string is ("Licenses".GetViewStateId), as
''' QueryUtility.GetViewStateId gives it; Nothing when no view has that custom id.
''' </summary>
Public Module QueryUtilityExtensions

    <Extension()>
    Public Function GetViewStateId(ByVal viewCustomId As String) As String
        Return QueryUtility.GetViewStateId(viewCustomId)
    End Function

End Module
