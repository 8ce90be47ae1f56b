' Describes one column filter as a UI object (Filter), and fills, converts and checks it against a
' view's column. FilterUtil is built for a column id and a ViewState, looks the column up in the
' view's palette, and keeps both for later calls. Fill copies saved filter settings from the view
' design when the filter is inline, then recomputes the display name, operator choices, value type
' and list values from the column. ToModel turns the filled object into a Views.FilterModel, and
' Validate parses the value as its value type demands.
Imports System.ComponentModel.DataAnnotations
Imports Sydatra.Services
Imports LorroZa.Core.Queries
Imports LorroZa.Web

Namespace View.Filters

    ''' <summary>
    ''' Data object holding a filter's UI state; FilterUtil.Fill writes most of it and ToModel and
    ''' Validate read it.
    ''' </summary>
    Public Class Filter

        Public Property AutoValueId As String

        Public Property AutoValueName As String

        Public Property AutoValueList As FilterList = New FilterList

        Public Property AutoValueActive As Boolean

        Public Property AutoValueEnabled As Boolean

        ' Identifier for the column
        Public Property ColumnId As String

        ' Name for the column
        Public Property ColumnName As String

        ' Data type for the column
        Public Property ColumnType As String

        ''' <summary>
        ''' Defaults to True, so a new filter counts as enabled unless FillInline copies a saved
        ''' disabled state.
        ''' </summary>
        Public Property Enabled As Boolean = True

        ' Identifier for the filter
        Public Property Id As String

        ' Flag to indicate that filter should be displayed inline
        Public Property Inline As Boolean

        ' Name of the filter
        Public Property Name As String

        ' Identifies the current operator as an integer value
        Public Property [Operator] As Integer = 0

        ' Name for the current operator
        Public Property OperatorName As String

        ' List of operators
        Public Property OperatorList As FilterList = New FilterList

        Public Property ScalarFunctionId As String
        Public Property ScalarFunctionName As String
        Public Property ScalarFunctionList As FilterList = New FilterList
        ' True if a scalar function has been applied
        Public Property ScalarFunctionActive As Boolean
        ' True if, as applied in the UI, scalar functions are not active.
        ' This can occur if the selected value type not compatible with
        ' the scalar function, for example if value type is changed from
        ' 'int32' to, say, 'string'.
        Public Property ScalarFunctionEnabled As Boolean

        ' Filter value
        Public Property Value As String

        ' Describes the type of value
        Public Property ValueType As String

        ' List of values for value types 'values' or 'range'
        Public Property ValueList As FilterList = New FilterList

        Public Property Verse As String

    End Class


    ''' <summary>
    ''' Provides support for column filters
    ''' </summary>
    Public Class FilterUtil

        Private _Column As QueryColumn

        Private _ViewState As ViewState

        ''' <summary>
        ''' The column is resolved once here from a freshly loaded palette, so every later call
        ''' works on that same QueryColumn.
        ''' </summary>
        Public Sub New(columnId As String, viewState As ViewState)
            _Column = viewState.LoadPalette().Column(columnId)
            _ViewState = viewState
        End Sub

        Private ReadOnly Property Column As QueryColumn
            Get
                Return _Column
            End Get
        End Property

        Private ReadOnly Property ViewState As ViewState
            Get
                Return _ViewState
            End Get
        End Property

        ''' <summary>
        ''' FillInline runs first, so saved enabled, operator, value and verse settings are in place
        ''' before the column-derived lists are computed; those lists always replace whatever the
        ''' caller sent.
        ''' </summary>
        Public Sub Fill(uio As Filter)
            If uio.Inline Then
                FillInline(uio)
            End If

            uio.Name = GetName(uio.Name)
            uio.OperatorList = GetOperatorList()
            uio.ValueType = GetValueType()
            uio.ValueList = GetValueList()
        End Sub

        ''' <summary>
        ''' The name goes through GetName rather than being copied, so the model carries the
        ''' column's current name from the design or bounds when one exists.
        ''' </summary>
        Public Function ToModel(uio As Filter) As Views.FilterModel
            Return New Views.FilterModel With {
                .enabled = uio.Enabled,
                .id = uio.Id,
                .name = GetName(uio.Name),
                .operator = uio.Operator,
                .value = uio.Value,
                .verse = uio.Verse
            }
        End Function

        ''' <summary>
        ''' Values are only parsed when the operator has neither bit of mask 192 set: operator 3
        ''' gives 3 And 192 = 0 and is checked, operator 64 gives 64 and is skipped. A ValueType
        ''' sent by the caller wins over the one derived from the column, and types such as "string"
        ''' or "list" match no case and pass unchecked.
        ''' </summary>
        Public Sub Validate(uio As Filter)
            If (uio.Operator And 192) = 0 Then
                Dim [type] As String = If(uio.ValueType, GetValueType())
                Select Case [type]
                    Case "int32"
                        ValidateValueInt32(uio.Value)
                    Case "int64"
                        ValidateValueInt64(uio.Value)
                    Case "decimal"
                        ValidateValueDecimal(uio.Value)
                    Case "date"
                        ValidateValueDate(uio.Value)
                End Select
            End If
        End Sub

        Private Sub FillInline(uio As Filter)
            ' Looks up the saved filter by the column's id, so an inline filter has at most one
            ' stored counterpart; if none is found the Filter keeps its own values.
            Dim fltr As ViewFilter = ViewState.Design.ColumnFilters.Filter(Column.Id)

            If fltr IsNot Nothing Then
                With fltr
                    uio.Enabled = .IsEnabled
                    uio.Operator = .Operator
                    uio.Value = .Value
                    uio.Verse = .Verse
                End With
            End If
        End Sub

        ''' <summary>
        ''' Name lookup order is the design column, then the bounds column, then the palette column;
        ''' the passed name, or an empty string, is returned only when there is no view state or
        ''' column.
        ''' </summary>
        Public Function GetName(Optional name As String = Nothing) As String
            Dim columnId As String = Column?.Id
            If ViewState Is Nothing OrElse Column Is Nothing Then
                Return If(name, String.Empty)
            ElseIf ViewState.Design.Columns.Column(columnId) IsNot Nothing Then
                Return ViewState.Design.Columns.Column(columnId).Name
            ElseIf ViewState.Bounds.Columns.Column(columnId) IsNot Nothing Then
                Return ViewState.Bounds.Columns.Column(columnId).Name
            ElseIf Column IsNot Nothing Then
                Return Column.Name
            Else
                Return If(name, String.Empty)
            End If
        End Function

        Private Function GetOperatorList() As FilterList
            Dim operators As New FilterList

            For Each item In OperatorInfo.GetOperators(Column.Operators)
                ' Operator ids go through CInt and then to a string, so each entry's Value is a
                ' numeric string such as "3" that matches the integer Operator property.
                operators.Add(New FilterListItem(item.Name, CInt(item.Id).ToString()))
            Next

            Return operators
        End Function

        Private Function GetValueList() As FilterList
            Dim values As New FilterList

            For Each item In Column.GetListValues()
                values.Add(New FilterListItem(item.Name, item.Value))
            Next

            Return values
        End Function

        ''' <summary>
        ''' A missing filter class and any class not listed give "string". For "default" the column
        ''' type's name is lowercased, so a column typed Int32 gives "int32", which Validate's cases
        ''' match.
        ''' </summary>
        Private Function GetValueType() As String
            Select Case Column?.FilterClass
                Case Nothing
                    Return "string"

                Case "default"
                    Return Column.ColumnType.Name.ToLower()

                Case "date"
                    Return "date"

                Case "list"
                    Return "list"

                Case Else
                    Return "string"

            End Select
        End Function

        Private Sub ValidateValueInt32(value As String)
            Dim v As Int32 = 0
            ' TryParse with no culture argument uses the current culture, so what counts as valid
            ' follows the server's regional settings; on failure a ServiceError with
            ' InvalidRequest goes to RuleViolationManager.Throw.
            If Not Int32.TryParse(value, v) Then
                RuleViolationManager.Throw(New ServiceError(ErrorCode.InvalidRequest, "Value is not a valid integer."))
            End If
        End Sub

        Private Sub ValidateValueInt64(value As String)
            Dim v As Long = 0
            If Not Long.TryParse(value, v) Then
                RuleViolationManager.Throw(New ServiceError(ErrorCode.InvalidRequest, "Value is not a valid 64-bit integer."))
            End If
        End Sub

        Private Sub ValidateValueDecimal(value As String)
            Dim v As Decimal = 0
            If Not Decimal.TryParse(value, v) Then
                RuleViolationManager.Throw(New ServiceError(ErrorCode.InvalidRequest, "Value is not a valid decimal."))
            End If
        End Sub

        Private Sub ValidateValueDate(value As String)
            Dim v As Date = Nothing
            If Not Date.TryParse(value, v) Then
                RuleViolationManager.Throw(New ServiceError(ErrorCode.InvalidRequest, "Value is not a valid date."))
            End If
        End Sub

    End Class

End Namespace
