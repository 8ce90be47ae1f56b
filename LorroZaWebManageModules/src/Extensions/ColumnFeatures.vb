' Defines the editable view of a column and a set of features, each binding one group of editor
' fields to that view. Each feature's Load copies values from the shared ColumnUIO into its own
' properties, and its Save writes them back. MeetsLoadConditions uses the column's TypeID or
' create state to decide whether a feature takes part. Type-specific settings live in the
' string-keyed Properties dictionary, so features reading the same key share a value, as the
' decimal and format features do with "decimals". Service failures are either added to the
' arbiter's error list or raised through the rule-violation manager.
Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Web.UI.FeatureSets.Editors
Imports LorroZa.Web.UI.FeatureSets.ResourceResolvers
Imports LorroZa.Common
Imports LorroZa.Services.Extensions
Imports LorroZa.Web.UI.FeatureSets.Editors.FormatEditor
Imports Sydatra.Services
Imports System.Web.Mvc

Namespace Extensions

#Region "UIO"

    ''' <summary>
    ''' Flat view of a column that the features read and write. Properties starts as an empty
    ''' dictionary, so features can query keys without checking the dictionary itself for Nothing.
    ''' </summary>
    Public Class ColumnUIO

        Public Sub New()
            IsReadOnly = False
            Properties = New ColumnPropertiesUIO()
        End Sub

        Public Property ID As Integer?
        Public Property ExtensionID As Integer
        Public Property TypeID As String
        Public Property Name As String
        Public Property Description As String
        Public Property CustomID As String
        Public Property DatabaseName As String
        ''' <summary>
        ''' AllowHtml lets MVC model binding accept markup in the tooltip without request validation
        ''' rejecting it.
        ''' </summary>
        <AllowHtml>
        Public Property Tooltip As String
        Public Property IsReadOnly As Boolean
        Public Property IsUnique As Boolean
        Public Property IsUniqueAllowed As Boolean
        Public Property Properties As ColumnPropertiesUIO
    End Class

    ''' <summary>
    ''' Loose settings bag keyed by name. Each getter returns its default only when the key is
    ''' absent; a present key is always converted from whatever object is stored.
    ''' </summary>
    Public Class ColumnPropertiesUIO
        Inherits Dictionary(Of String, Object)

#Region "Property Accessors"

#Region "Set/Get"

        Friend Function GetInteger(key As String, Optional def As Integer = 0) As Integer
            Dim value As Object = Nothing

            If (Not TryGetValue(key, value)) Then
                Return def
            Else
                ' CInt converts the stored object, so a boxed Long 2 or the string "2" both give
                ' 2. A key that is present but holds Nothing gives 0, not def.
                Return CInt(value)
            End If
        End Function

        Friend Function GetString(key As String) As String
            Dim value As Object = Nothing
            If (Not TryGetValue(key, value)) Then
                Return Nothing
            Else
                Return CType(value, String)
            End If
        End Function

        Friend Function GetDecimal(key As String) As Decimal?
            Dim value As Object = Nothing
            If (Not TryGetValue(key, value)) Then
                Return Nothing
            Else
                ' A missing key gives no value. A present key holding Nothing converts to 0, so
                ' callers can't tell a stored null from zero.
                Return CType(value, Decimal)
            End If
        End Function

        ''' <summary>
        ''' Adds or overwrites the key, so saving the same key repeatedly never hits the
        ''' duplicate-key exception that Add alone would throw.
        ''' </summary>
        Friend Sub SetValue(key As String, value As Object)
            If (Not Keys.Contains(key)) Then
                Add(key, value)
            Else
                Me.Item(key) = value
            End If
        End Sub

#End Region

#End Region

    End Class

#End Region

#Region "Features"

#Region "Column Type Specific"


    ''' <summary>
    ''' Label and icon settings, shown only for boolean columns.
    ''' </summary>
    <ResourceAssignment(GetType(Web.Resources.Features), "ColumnBoolean")>
    Public Class ColumnBooleanFeature
        Inherits Feature(Of ColumnUIO)

        Public Sub New(target As TargetContext)
            MyBase.New(target)
        End Sub

        <Editors.Modifiers.Order(1)>
        <Editors.Modifiers.Required>
        <Editors.StringEditor(Max:=50)>
        <Editors.Modifiers.MapErrorCodes(ColumnRules.ErrorCodes.LabelRequired)>
        Property Label As String

        <Editors.Modifiers.Order(2)>
        <Editors.IconEditor()>
        Property Icon As String

        Public Overrides Sub Load()
            ' Missing keys load as Nothing, so a new boolean column starts with empty fields.
            Me.Label = Me.Target.Properties.GetString("label")
            Me.Icon = Me.Target.Properties.GetString("icon")
        End Sub

        Public Overrides Sub Save()
            Me.Target.Properties.SetValue("label", Me.Label)
            Me.Target.Properties.SetValue("icon", Me.Icon)
        End Sub

        Public Overrides Function MeetsLoadConditions() As Boolean
            Return Me.Target.TypeID = "boolean"
        End Function

    End Class

    ''' <summary>
    ''' Decimal-places setting for decimal columns. The 0–28 bound matches the scale range a .NET
    ''' Decimal supports.
    ''' </summary>
    <ResourceAssignment(GetType(Web.Resources.Features), "ColumnDecimal")>
    Public Class ColumnDecimalFeature
        Inherits Feature(Of ColumnUIO)

        Public Sub New(target As TargetContext)
            MyBase.New(target)
        End Sub

        <Editors.Modifiers.Order(1)>
        <Editors.Modifiers.Required>
        <IntegerEditor(MinValue:=0, MaxValue:=28)>
        Property DecimalPlaces As Integer


        Public Overrides Sub Load()
            ' A missing key loads as 0. A column built by the arbiter's generate step already
            ' carries 2.
            Me.DecimalPlaces = Me.Target.Properties.GetInteger("decimals", 0)
        End Sub

        Public Overrides Sub Save()
            Me.Target.Properties.SetValue("decimals", Me.DecimalPlaces)
        End Sub

        Public Overrides Function MeetsLoadConditions() As Boolean
            Return Me.Target.TypeID = "decimal"
        End Function

    End Class

    ''' <summary>
    ''' Display-format setting for date and numeric columns. Scale is read from "decimals" but never
    ''' saved here, so only the decimal feature writes that key.
    ''' </summary>
    <ResourceAssignment(GetType(Web.Resources.Features), "ColumnFormat")>
    Public Class ColumnFormatFeature
        Inherits Feature(Of ColumnUIO)

        Public Sub New(target As TargetContext)
            MyBase.New(target)
        End Sub

        <Editors.FormatEditor>
        Public Property Format As New FormatEditorDTO()

        Public Overrides Sub Load()
            ' Scale and Type are set before the format string, so the editor DTO is complete once
            ' Load returns.
            Me.Format.Scale = Me.Target.Properties.GetInteger("decimals", 0)
            Me.LoadType()
            Me.LoadFormat()
        End Sub

        Public Overrides Sub Save()
            Me.Target.Properties.SetValue("format", Me.Format.Format)
        End Sub

        Public Overrides Function MeetsLoadConditions() As Boolean
            Return (Me.Target.TypeID = "datetime") OrElse (Me.Target.TypeID = "decimal") OrElse (Me.Target.TypeID = "int32") OrElse (Me.Target.TypeID = "int64")
        End Function

        Private Sub LoadType()
            ' TypeIDs not listed leave Type unchanged. MeetsLoadConditions only admits these four
            ' types anyway.
            Select Case (Me.Target.TypeID)
                Case "int32", "int64"
                    Me.Format.Type = FormatEditorDTO.FormatType.Integer
                Case "decimal"
                    Me.Format.Type = FormatEditorDTO.FormatType.Decimal
                Case "datetime"
                    Me.Format.Type = FormatEditorDTO.FormatType.DateTime
            End Select
        End Sub

        Private Sub LoadFormat()
            Dim format As String = Me.Target.Properties.GetString("format")
            ' A blank or whitespace-only format falls back to a .NET standard format string: "d"
            ' (short date) for datetime, "g" (general) otherwise. For example, an int32 column
            ' with no stored format gets "g".
            If (String.IsNullOrWhiteSpace(format)) Then
                If (Me.Target.TypeID = "datetime") Then
                    Me.Format.Format = "d"
                Else
                    Me.Format.Format = "g"
                End If
            Else
                Me.Format.Format = format
            End If
        End Sub

    End Class

    ''' <summary>
    ''' Read-only list of search groups that reference the column; it has no Save. It is shown only
    ''' for existing columns, because a column still being created has no ID to query.
    ''' </summary>
    <MacroEditor(Script:="PD.Manage.Modules.DataModel.ExtensionColumnSearchGroupsFeature")>
    Public Class ColumnSearchGroupsFeature
        Inherits Feature(Of ColumnUIO)

        Public Sub New(target As TargetContext)
            MyBase.New(target)
        End Sub

        Public Property Usage As Object

        Public Overrides Sub Load()
            ' Usage is the Data the response holds when the call succeeds.
            Dim resp As ServiceResponse(Of ColumnReferences) = New ColumnServiceClient().GetSearchGroups(Me.Target.ID)
            ' A failed lookup is recorded on the arbiter rather than thrown, leaving Usage as
            ' Nothing.
            If resp.HasError Then
                Me.Arbiter.Errors.AddError(resp.Error)
            Else
                Me.Usage = resp.Data
            End If
        End Sub

        Public Overrides Function MeetsLoadConditions() As Boolean
            Return Not Me.Arbiter.IsCreateRequired
        End Function
    End Class

    ''' <summary>
    ''' Same pattern as the search-group feature, but lists the forms that reference the column.
    ''' </summary>
    <MacroEditor(Script:="PD.Manage.Modules.DataModel.ExtensionColumnFormUsageFeature")>
    Public Class ColumnFormUsageFeature
        Inherits Feature(Of ColumnUIO)

        Public Sub New(target As TargetContext)
            MyBase.New(target)
        End Sub

        Public Property Usage As Object

        Public Overrides Sub Load()
            Dim resp As ServiceResponse(Of ColumnReferences) = New ColumnServiceClient().GetForms(Me.Target.ID)
            If resp.HasError Then
                Me.Arbiter.Errors.AddError(resp.Error)
            Else
                Me.Usage = resp.Data
            End If
        End Sub

        Public Overrides Function MeetsLoadConditions() As Boolean
            Return Not Me.Arbiter.IsCreateRequired
        End Function
    End Class

#End Region

#Region "General Info Features"

    ''' <summary>
    ''' Core column fields, copied one-to-one between this feature and the UIO in Load and Save.
    ''' </summary>
    <ResourceAssignment(GetType(Web.Resources.Features), "Column")>
    Public Class ColumnGeneralFeature
        Inherits Feature(Of ColumnUIO)

        Public Sub New(target As TargetContext)
            MyBase.New(target)
        End Sub

        ''' <summary>
        ''' The ListEditor on ColumnTypeId names this key, and SetInitializationData stores the type
        ''' list under it.
        ''' </summary>
        Const COLUMN_TYPE_LIST_ID = "columnTypeList"

        ''' <summary>
        ''' The string given to Lock matches the IsCreate method below, and the Ignore modifier on
        ''' IsUnique likewise matches IsUniqueNotAllowed.
        ''' </summary>
        <Editors.Modifiers.Order(1)>
        <Editors.Modifiers.Lock("IsCreate", False)>
        <Editors.Modifiers.MapErrorCodes(ColumnRules.ErrorCodes.TypeID)>
        <Editors.ListEditor(COLUMN_TYPE_LIST_ID)>
        <Editors.Modifiers.OnChangePostback(False)>
        Property ColumnTypeId As String

        <Editors.Modifiers.Order(2)>
        <Editors.Modifiers.Required>
        <Editors.Modifiers.MapErrorCodes(ColumnRules.ErrorCodes.NameExists, ColumnRules.ErrorCodes.NameRequired)>
        <Editors.StringEditor(Max:=100)>
        Property Name As String

        <Editors.Modifiers.Order(3)>
        <Editors.Modifiers.CustomId()>
        <Editors.Modifiers.MapErrorCodes(ColumnRules.ErrorCodes.CustomIDRequired, ColumnRules.ErrorCodes.CustomIDExists)>
        <Editors.StringEditor(Max:=50)>
        Public Property CustomID As String

        <Editors.Modifiers.Order(4)>
        <Editors.Modifiers.MapErrorCodes(ColumnRules.ErrorCodes.DatabaseNameExists, ColumnRules.ErrorCodes.DatabaseNameRequired)>
        <Editors.StringEditor(Max:=100)>
        Public Property DatabaseName As String

        <Editors.Modifiers.Order(5)>
        <Editors.Modifiers.MapErrorCodes(ColumnRules.ErrorCodes.DescriptionMaxLength)>
        <Editors.TextAreaEditor(Max:=1000)>
        Public Property Description As String

        <Editors.Modifiers.Order(4)>
        <Editors.BooleanEditor()>
        Public Property IsReadOnly As Boolean

        <Editors.Modifiers.Order(5)>
        <Editors.Modifiers.Ignore("IsUniqueNotAllowed", True)>
        <Editors.Modifiers.MapErrorCodes(ColumnRules.ErrorCodes.NotUniqueable)>
        <Editors.BooleanEditor()>
        Public Property IsUnique As Boolean

        Public Overrides Sub Load()
            Me.ColumnTypeId = Me.Target.TypeID
            Me.Name = Me.Target.Name
            Me.CustomID = Me.Target.CustomID
            Me.DatabaseName = Me.Target.DatabaseName
            Me.Description = Me.Target.Description
            Me.IsReadOnly = Me.Target.IsReadOnly
            Me.IsUnique = Me.Target.IsUnique
        End Sub

        Public Overrides Sub Save()
            Me.Target.TypeID = Me.ColumnTypeId
            Me.Target.Name = Me.Name
            Me.Target.CustomID = Me.CustomID
            Me.Target.DatabaseName = Me.DatabaseName
            Me.Target.Description = Me.Description
            Me.Target.IsReadOnly = Me.IsReadOnly
            Me.Target.IsUnique = Me.IsUnique
        End Sub

        Function IsCreate() As Boolean
            Return Me.Arbiter.IsCreateRequired
        End Function

        Function IsUniqueNotAllowed() As Boolean
            ' Returns True when the extension is not list data, or when the column is string or
            ' multi. For example, an int32 column on a list extension gives False, so IsUnique is
            ' offered. Every call loads the extension through the service.
            Return Not IsListExtnsion() OrElse Me.Target.TypeID = "string" OrElse Me.Target.TypeID = "multi"
        End Function

        Protected Overrides Sub SetInitializationData(data As Dictionary(Of String, Object))
            ' Dictionary.Add throws if this key is already present in the initialization data.
            data.Add(COLUMN_TYPE_LIST_ID, Me.GenerateColumnTypeList)
        End Sub

        ''' <summary>
        ''' Each service column type becomes a ListItem of its name and ID. On failure the
        ''' rule-violation manager is invoked instead of returning a partial list.
        ''' </summary>
        Private Function GenerateColumnTypeList() As List(Of UI.FeatureSets.Editors.ListItem)
            Dim svc As IColumnService = New ColumnServiceClient()

            Dim _list As New List(Of UI.FeatureSets.Editors.ListItem)

            Dim resp As ServiceResponse(Of ColumnTypeCollection) = svc.GetColumnTypes
            If (Not resp.HasError) Then
                For Each _columnType In resp.Data
                    _list.Add(New ListItem(_columnType.Name, _columnType.ID))
                Next
            Else
                RuleViolationManager.Throw(resp.Error)
            End If

            Return _list
        End Function

        ''' <summary>
        ''' On a service error, the error is recorded and False is returned, which
        ''' IsUniqueNotAllowed then treats as not allowed.
        ''' </summary>
        Private Function IsListExtnsion() As Boolean
            Dim result As Boolean = False
            Dim service As IExtensionService = New ExtensionServiceClient()

            Dim resp As ServiceResponse(Of ExtensionDTO) = service.LoadExtension(Me.Target.ExtensionID)
            If resp.HasError Then
                Me.Arbiter.Errors.AddError(resp.Error)
            Else
                result = resp.Data.IsListData
            End If

            Return result
        End Function

    End Class

    ''' <summary>
    ''' List selection for single and multi columns. The list's ID and display name are stored side
    ''' by side in Properties.
    ''' </summary>
    <ResourceAssignment(GetType(Web.Resources.Features), "ColumnList")>
    Public Class ColumnListFeature
        Inherits Feature(Of ColumnUIO)

        Public Sub New(target As TargetContext)
            MyBase.New(target)
        End Sub

        <Editors.Modifiers.Order(1)>
        <Editors.Modifiers.Required()>
        <Editors.Modifiers.Lock("IsCreate", False)>
        <Editors.Modifiers.MapErrorCodes(ColumnRules.ErrorCodes.ListID, ColumnRules.ErrorCodes.ListNotFound)>
        <SelectionListEditor("ListName", Nothing)>
        Property ListId As Integer

        Private _listName As String
        Public Property ListName As String
            Get
                Return _listName
            End Get
            Set(value As String)
                _listName = value
            End Set
        End Property

        Public Overrides Sub Load()
            ' A missing "listID" loads as 0 and a missing "listName" as Nothing.
            Me.ListId = Me.Target.Properties.GetInteger("listID")
            Me.ListName = Me.Target.Properties.GetString("listName")
        End Sub
        Public Overrides Sub Save()
            Me.Target.Properties.SetValue("listID", Me.ListId)
            Me.Target.Properties.SetValue("listName", Me.ListName)
        End Sub

        Public Overrides Function MeetsLoadConditions() As Boolean
            ' Or evaluates both comparisons, unlike OrElse, but the result is the same.
            Return (Me.Target.TypeID = "multi") Or (Me.Target.TypeID = "single")
        End Function

        Function IsCreate() As Boolean
            Return Me.Arbiter.IsCreateRequired
        End Function

    End Class

    ''' <summary>
    ''' Lower and upper bounds for date, numeric and string columns. They are kept as text up to 50
    ''' characters whatever the column type.
    ''' </summary>
    <ResourceAssignment(GetType(Web.Resources.Features), "ColumnMinMax")>
    Public Class ColumnMinMaxFeature
        Inherits Feature(Of ColumnUIO)

        Public Sub New(target As TargetContext)
            MyBase.New(target)
            Me.Minimum = Nothing
            Me.Maximum = Nothing
        End Sub

        <Editors.Modifiers.Order(2)>
        <Editors.Modifiers.MapErrorCodes(ColumnRules.ErrorCodes.MinValue)>
        <Editors.StringEditor(Max:=50)>
        Public Property Minimum As String

        <Editors.Modifiers.Order(3)>
        <Editors.Modifiers.MapErrorCodes(ColumnRules.ErrorCodes.MaxValue)>
        <Editors.StringEditor(Max:=50)>
        Public Property Maximum As String

        Public Overrides Sub Load()
            Me.Minimum = Me.Target.Properties.GetString("min")
            Me.Maximum = Me.Target.Properties.GetString("max")
        End Sub

        Public Overrides Sub Save()
            ' Cleared fields are saved as Nothing, so the keys stay in Properties with null values
            ' rather than being removed.
            Me.Target.Properties.SetValue("min", Me.Minimum)
            Me.Target.Properties.SetValue("max", Me.Maximum)
        End Sub

        Public Overrides Function MeetsLoadConditions() As Boolean
            Return (Me.Target.TypeID = "datetime" _
                OrElse Me.Target.TypeID = "decimal" _
                OrElse Me.Target.TypeID = "int32" _
                OrElse Me.Target.TypeID = "int64" _
                OrElse Me.Target.TypeID = "string")
        End Function

    End Class

#End Region

#End Region

End Namespace
