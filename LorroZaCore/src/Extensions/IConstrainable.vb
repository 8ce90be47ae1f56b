' Declares settable Min and Max bounds beside fixed AbsoluteMin and AbsoluteMax; SetConstraints
' takes both bounds as strings and returns a Status.
Namespace Extensions
Public Interface IConstrainable
	Enum Status
		''' <summary>
		''' OK is zero, so an unassigned Status reads as success.
		''' </summary>
		OK = 0
		InvalidFormatMin
		InvalidFormatMax
		InvalidRangeMin
		InvalidRangeMax
		InvalidRange
    End Enum

	Property Min As IConvertible
	Property Max As IConvertible
    ReadOnly Property AbsoluteMin As IConvertible
    ReadOnly Property AbsoluteMax As IConvertible

    Function SetConstraints(min As String, max As String) As Status
    Sub Validate(val As IConvertible)
End Interface
End Namespace
