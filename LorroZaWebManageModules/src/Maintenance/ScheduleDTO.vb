' Validates a maintenance schedule request. StartAt is required, and Validate rejects a time more
' than 30 seconds before the current local time or more than one year after it; each failure is
' reported against StartAt.
Imports System.ComponentModel.DataAnnotations
Namespace Maintenance
    Public Class ScheduleDTO
        Implements System.ComponentModel.DataAnnotations.IValidatableObject

        <Required()> _
          <Display(Name:="Date")> _
          Public Property StartAt() As Date?

        Public Function Validate(ByVal validationContext As ValidationContext) As IEnumerable(Of ValidationResult) Implements System.ComponentModel.DataAnnotations.IValidatableObject.Validate
            Dim results As New List(Of ValidationResult)
            ' The 30-second allowance lets a value that just slipped into the past still pass: at
            ' 10:00:00, 9:59:45 is accepted but 9:59:20 is rejected. A missing value adds no
            ' result here, so only the Required attribute reports it.
            If StartAt.HasValue AndAlso StartAt < Now.AddSeconds(-30) Then
                results.Add(New ValidationResult("Maintenance cannot be scheduled for a date/time in the past.", {"StartAt"}))
            End If
            If StartAt.HasValue AndAlso StartAt > Now.AddYears(1) Then
                results.Add(New ValidationResult("Maintenance cannot be scheduled for more than a year in advance.", {"StartAt"}))
            End If
            Return results
        End Function
    End Class
End Namespace
