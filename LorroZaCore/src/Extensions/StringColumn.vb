' Defines a text extension column stored as NVARCHAR(MAX), where Min and Max limit the character
' length rather than the value. SetConstraints parses those lengths as integers from 0 up, and
' Validate compares each value's length against them. The database column itself carries no length
' limit.
Imports Sydatra.Data.Audit

Namespace Extensions

	<Auditable("AuditExtensionColumn")> _
	Public Class StringColumn
		Inherits Constrainable

		Public Overrides ReadOnly Property AbsoluteMax As IConvertible
			Get
				Return Int32.MaxValue
			End Get
		End Property

		Public Overrides ReadOnly Property AbsoluteMin As IConvertible
			Get
				' Negative lengths are refused, so a min of "-1" parses but returns
				' InvalidRangeMin.
				Return 0
			End Get
		End Property

		<Auditable()> _
		Public Overrides ReadOnly Property ColumnClass() As String
			Get
				Return "StringColumn"
			End Get
		End Property

		Public Overrides ReadOnly Property IsUniqueAllowed As Boolean
			Get
				Return False
			End Get
		End Property

		Protected Sub New()
		End Sub

		Friend Sub New(ByVal columnType As ExtensionColumnType, ByVal name As String, ByVal desc As String)
			MyBase.New(columnType, name, desc)
		End Sub

		Public Overrides Function SetConstraints(ByVal min As String, ByVal max As String) As Status
			Dim min0 As Integer? = Nothing
			Dim max0 As Integer? = Nothing

			If String.IsNullOrWhiteSpace(min) Then
				Me.Min = Nothing
			Else
				Dim i = 0
				If Not Integer.TryParse(min, i) Then Return Status.InvalidFormatMin
				If i < AbsoluteMin.ToInt32(Nothing) OrElse
					i > AbsoluteMax.ToInt32(Nothing) Then Return Status.InvalidRangeMin
				min0 = i
			End If

			If String.IsNullOrWhiteSpace(max) Then
				Me.Max = Nothing
			Else
				Dim i = 0
				If Not Integer.TryParse(max, i) Then Return Status.InvalidFormatMax
				If i < AbsoluteMin.ToInt32(Nothing) OrElse
					i > AbsoluteMax.ToInt32(Nothing) Then Return Status.InvalidRangeMax
				max0 = i
			End If

			' Min may equal Max, so ("5", "5") accepts only 5-character values.
			If min0 IsNot Nothing AndAlso max0 IsNot Nothing AndAlso min0 > max0 Then
				Return Status.InvalidRange
			End If

			If min0 IsNot Nothing Then Me.Min = min0.Value
			If max0 IsNot Nothing Then Me.Max = max0.Value

			Return Status.OK
		End Function

		Public Overrides Sub Validate(ByVal val As IConvertible)
			' Any IConvertible is measured through its string form, so the number 12345 counts as
			' 5 characters. Nothing skips the checks.
			Dim value As String = If(val Is Nothing, Nothing, val.ToString(Nothing))

			If value IsNot Nothing Then
				Dim min0 = If(Min?.ToInt32(Nothing), CType(Nothing, Integer?))
				Dim max0 = If(Max?.ToInt32(Nothing), CType(Nothing, Integer?))

				' With Min 3 and Max 10, "ab" (2 characters) throws here. "abc" and a 10-character
				' value pass, and an 11-character value throws below.
				If min0 IsNot Nothing AndAlso value.Length < min0 Then
					Throw New ArgumentOutOfRangeException("val", String.Format("Must contain at least {0} characters.", min0.Value))
				End If

				If max0 IsNot Nothing AndAlso value.Length > max0 Then
					Throw New ArgumentOutOfRangeException("val", String.Format("Must contain less than {0} characters.", max0.Value))
				End If
			End If
		End Sub

		Protected Friend Overrides Function GetColumnSQL() As String
			Return "NVARCHAR(MAX)"
		End Function

	End Class

End Namespace
