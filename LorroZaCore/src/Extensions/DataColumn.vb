Namespace Extensions
Public MustInherit Class DataColumn
	Inherits ExtensionColumn
	Implements IConstrainable, IFormattable

#Region "Constants"

	''' <summary>Maximum safe integer for representation in IEEE-754.</summary>
	''' <remarks>Equivalent to 2^53 - 1</remarks>
	Public Const JS_NUMBER_MAX As Long = 9007199254740991L
	''' <summary>Minimum safe integer for representation in IEEE-754.</summary>
	''' <remarks>Equivalent to -(2^53 - 1)</remarks>
	Public Const JS_NUMBER_MIN As Long = -9007199254740991L
    ''' <summary>
    ''' Lowercase general format; IsDefaultFormat compares case-sensitively, so "G" does not count
    ''' as default.
    ''' </summary>
    Protected Const DEFAULT_FORMAT As String = "g"

#End Region

    ''' <summary>format string used by <see cref="FormatValue"/> and <see cref="GetFormat"/></summary>
    ''' <remarks>backing field for <seealso cref="Format"/> property</remarks>
    Private _format As String
    ''' <summary>literal min boundary of type described by <see cref="CLR_TYPE_NAME"/> for this instance</summary>
	Private _Min As IConvertible
    ''' <summary>literal max boundary of type described by <see cref="CLR_TYPE_NAME"/> for this instance</summary>
	Private _Max As IConvertible

	Public MustOverride ReadOnly Property AbsoluteMin As IConvertible Implements IConstrainable.AbsoluteMin
	Public MustOverride ReadOnly Property AbsoluteMax As IConvertible Implements IConstrainable.AbsoluteMax

	''' <summary>Formats <paramref name="val"/> into value described by <see cref="ExtensionColumn.CLR_TYPE_NAME"/> according to the formatting rules described via <see cref="IFormattable.Format"/></summary>
    ''' <param name="val">value to convert</param>
    ''' <returns><see cref="IFormattable.GetFormat"/> applied to <paramref name="val"/></returns>
	Public MustOverride Function FormatValue(val As IConvertible) As String Implements IFormattable.FormatValue

	Public MustOverride Function GetFormat() As String Implements IFormattable.GetFormat

	Public MustOverride Function SetConstraints(min As String, max As String) As IConstrainable.Status Implements IConstrainable.SetConstraints

	Public MustOverride Sub Validate(val As IConvertible) Implements IConstrainable.Validate

	<Sydatra.Data.Audit.Auditable>
	Public Overridable Property Format As String Implements IFormattable.Format
        Get
			' Callers get either Nothing or a non-blank string, never an empty or whitespace
			' value.
			Return If(String.IsNullOrWhiteSpace(_format), Nothing, _format)
		End Get
		Set(value As String)
            ' Whitespace-only input is stored as Nothing so the stored state matches what the
            ' getter reports.
            If String.IsNullOrWhiteSpace(value) Then
                _format = Nothing
                Return
            End If

            Me._format = value
        End Set
	End Property

	Public Overridable Property Min As IConvertible Implements IConstrainable.Min
		Get
			Return _Min
		End Get
		Set(value As IConvertible)
			_Min = value
		End Set
    End Property

	<Sydatra.Data.Audit.Auditable>
	Protected Overridable Property MinConstraint As String
		Get
			' Returns Nothing when no minimum is set.
			Return Min?.ToString(Nothing)
		End Get
		Set(value As String)
			' A String is itself IConvertible, so unless Min is overridden the text is stored as
			' given, unparsed.
			Min = value
		End Set
    End Property

	Public Overridable Property Max As IConvertible Implements IConstrainable.Max
		Get
			Return _Max
		End Get
		Set(value As IConvertible)
			_Max = value
		End Set
    End Property

	<Sydatra.Data.Audit.Auditable>
	Protected Overridable Property MaxConstraint As String
		Get
			Return Max?.ToString(Nothing)
		End Get
		Set(value As String)
			' As with MinConstraint, the text goes through the overridable Max setter without
			' parsing here.
			Max = value
		End Set
    End Property

	Protected Sub New()
	End Sub

	Protected Sub New(columnType As ExtensionColumnType, name As String, desc As String)
		MyBase.New(columnType, name, desc)
	End Sub

	Public Overridable Function Convert(val As IConvertible) As String
        ' A missing value stays Nothing rather than becoming an empty string.
        If val Is Nothing Then Return Nothing

        Return val.ToString(Nothing)
    End Function

	'''<summary>Returns True if <see cref="DEFAULT_FORMAT"/> matches <see cref="Format"/></summary>
	Protected Overridable Function IsDefaultFormat() As Boolean
		' A blank format counts as default, matching the Format getter's normalization.
		Return String.IsNullOrWhiteSpace(Format) OrElse Format.Equals(DEFAULT_FORMAT)
    End Function
End Class

End Namespace
