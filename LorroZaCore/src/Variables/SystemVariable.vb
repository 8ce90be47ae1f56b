' A persisted variable that is marked for auditing and stores its value as text. It keeps the
' value that was replaced alongside the current one. Callers read either value as a Boolean, Date,
' Decimal or String, chosen by Type. Shared methods find variables by name through named queries.
' SetValue moves the current value into PreviousValue before assigning the new one, which lets
' callers see what a change replaced. Any value that is blank or fails to parse comes back as
' Nothing instead of raising an error.
Imports Sydatra.Data
Imports Sydatra.Data.Audit
Imports Sydatra.Data.Entities
Imports NHibernate
Imports LorroZa.Services.Variables
Imports Sydatra.Core.Internals
Imports Sydatra.Core.Extensions

Namespace Variables
    ''' <summary>
    ''' Encapsulates a System Variable.
    ''' </summary>
    <Auditable("AuditVariable")>
    Public Class SystemVariable
        Inherits ElementBase(Of SystemVariable, Guid)

        ''' <summary>
        ''' Names must start with an ASCII letter, followed by letters, digits, underscores or
        ''' hyphens; for example "tax_rate-2" matches and "2rate" does not.
        ''' </summary>
        Public Shared ReadOnly Pattern As New Pattern("^[A-Za-z][A-Za-z0-9_\-]*$", My.Resources.VAR_PATTERN)

        <Auditable()> Public Overridable Property Type As VariableType

        ''' <summary>
        ''' The setter is protected, so outside code changes the value only through SetValue, which
        ''' also records the previous value.
        ''' </summary>
        <Auditable()> Public Overridable Property Value As String
            Get
                Return Me.CurrentValue
            End Get
            Protected Set(value As String)
                Me.CurrentValue = value
            End Set
        End Property

        Public Overridable ReadOnly Property HasValue As Boolean
            Get
                Return Me.HasCurrentValue
            End Get
        End Property

        Private _currentValue As String
        Protected Overridable Property CurrentValue As String
            Get
                Return _currentValue
            End Get
            Set(value As String)
                ' Every write to the current value passes through TrimOrNull, including the
                ' constructor's assignment via Value and each call to SetValue.
                _currentValue = value.TrimOrNull()
            End Set
        End Property

        Private _previousValue As String
        Protected Overridable Property PreviousValue As String
            Get
                Return _previousValue
            End Get
            Set(value As String)
                _previousValue = value.TrimOrNull()
            End Set
        End Property

        Protected Overridable ReadOnly Property HasCurrentValue As Boolean
            Get
                ' A value that is only whitespace counts as absent, so every typed getter returns
                ' Nothing for it.
                Return Not String.IsNullOrWhiteSpace(Me.CurrentValue)
            End Get
        End Property

        Protected Overridable ReadOnly Property HasPreviousValue As Boolean
            Get
                Return Not String.IsNullOrWhiteSpace(Me.PreviousValue)
            End Get
        End Property

        Protected Sub New()
        End Sub

        Public Sub New(name As String, type As VariableType, Optional value As String = Nothing)
            Me.Name = name
            Me.Type = type
            ' Assigning through Value writes only CurrentValue, so a newly built variable has no
            ' previous value and any getter called with previous = True returns Nothing.
            Me.Value = value
        End Sub

        Public Shared Function Exists(name As String) As Boolean
            Dim qry As IQuery = PersistableBase(Of SystemVariable, Guid).GetQuery("SystemVariable.Exists")
            ' The name is bound as a non-Unicode string parameter of the named query.
            qry.SetAnsiString("name", name)

            Return qry.Exists()
        End Function

        Public Overloads Shared Function Load(name As String) As SystemVariable
            Dim qry As IQuery = PersistableBase(Of SystemVariable, Guid).GetQuery("SystemVariable.Load")
            qry.SetAnsiString("name", name)

            Return qry.Result(Of SystemVariable)()
        End Function

        ''' <summary>
        ''' Returns Nothing when the chosen value is blank or is not "True" or "False" in any letter
        ''' case; for example "yes" gives Nothing.
        ''' </summary>
        Public Overridable Function GetBooleanValue(Optional previous As Boolean = False) As Boolean?
            Dim pval As Boolean
            Dim val As Boolean

            If previous Then
                If Me.HasPreviousValue AndAlso Boolean.TryParse(Me.PreviousValue, pval) Then
                    Return pval
                Else
                    Return Nothing
                End If
            Else
                If Me.HasCurrentValue AndAlso Boolean.TryParse(Me.CurrentValue, val) Then
                    Return val
                Else
                    Return Nothing
                End If
            End If
        End Function

        ''' <summary>
        ''' Date.TryParse uses the current culture, so the same stored text can parse differently,
        ''' or fail, under another culture.
        ''' </summary>
        Public Overridable Function GetDateValue(Optional previous As Boolean = False) As Date?
            Dim pval As Date
            Dim val As Date

            If previous Then
                If Me.HasPreviousValue AndAlso Date.TryParse(Me.PreviousValue, pval) Then
                    Return pval
                Else
                    Return Nothing
                End If
            Else
                If Me.HasCurrentValue AndAlso Date.TryParse(Me.CurrentValue, val) Then
                    Return val
                Else
                    Return Nothing
                End If
            End If
        End Function

        ''' <summary>
        ''' Decimal.TryParse also follows the current culture's number format.
        ''' </summary>
        Public Overridable Function GetDecimalValue(Optional previous As Boolean = False) As Decimal?
            Dim pval As Decimal
            Dim val As Decimal

            If previous Then
                If Me.HasPreviousValue AndAlso Decimal.TryParse(Me.PreviousValue, pval) Then
                    Return pval
                Else
                    Return Nothing
                End If
            Else
                If Me.HasCurrentValue AndAlso Decimal.TryParse(Me.CurrentValue, val) Then
                    Return val
                Else
                    Return Nothing
                End If
            End If
        End Function

        Public Overridable Function GetStringValue(Optional previous As Boolean = False) As String
            If previous Then
                Return If(Me.HasPreviousValue, Me.PreviousValue, Nothing)
            Else
                Return If(Me.HasCurrentValue, Me.CurrentValue, Nothing)
            End If
        End Function

        ''' <summary>
        ''' Each Case returns only when its parse succeeds; otherwise control falls out of the
        ''' Select to the final Return Nothing. A Number variable holding "abc", or a Type not
        ''' listed, therefore yields Nothing.
        ''' </summary>
        Public Overridable Function GetObjectValue(Optional previous As Boolean = False) As Object
            Select Case Me.Type
                Case VariableType.Boolean
                    Dim result As Boolean? = Me.GetBooleanValue(previous)
                    If result.HasValue Then Return result.Value
                Case VariableType.Date
                    Dim result As Date? = Me.GetDateValue(previous)
                    If result.HasValue Then Return result.Value
                Case VariableType.Number
                    Dim result As Decimal? = Me.GetDecimalValue(previous)
                    If result.HasValue Then Return result.Value
                Case VariableType.String
                    Return Me.GetStringValue(previous)
            End Select

            Return Nothing
        End Function

        ''' <summary>
        ''' Calling this twice with the same text leaves both values equal, so the second call
        ''' returns False. The comparison is ordinal and case-sensitive, so changing "True" to
        ''' "true" counts as a change.
        ''' </summary>
        Public Overridable Function SetValue(value As String) As Boolean
            Me.PreviousValue = Me.CurrentValue

            Me.CurrentValue = value

            Return Not String.Equals(Me.CurrentValue, Me.PreviousValue)
        End Function

        Public Overridable Function IsReferenced() As Boolean
            Dim qry As IQuery = PersistableBase(Of SystemVariable, Guid).GetQuery("SystemVariable.IsReferenced")
            qry.SetGuid("varID", Me.Id)

            ' Returns True only when the named query's integer result is exactly 1.
            Return (qry.Result(Of Integer)() = 1)
        End Function

    End Class

End Namespace
