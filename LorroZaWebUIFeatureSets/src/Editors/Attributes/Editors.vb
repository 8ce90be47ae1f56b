Imports Sydatra.Client.Extensions

Namespace Editors

    ''' <summary>
    ''' Edits a string value; Max limits its length (0: no limit), AllowDataTags lets the user put
    ''' data tags in it.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Property, AllowMultiple:=False)>
    Public Class StringEditor
        Inherits MicroEditor

        Public Sub New()
            Script = "PDJS.Shared.Features.Editors.StringEditor"
        End Sub

        Public Property Max As Integer
        Public Property AllowDataTags As Boolean
        Public Property Label As String
        Public Property Order As Integer
    End Class

    ''' <summary>
    ''' Edits a color; DefaultId names the theme color the value falls back to.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Property, AllowMultiple:=False)>
    Public Class ColorEditor
        Inherits MicroEditor

        Public Sub New()
            Script = "PDJS.Shared.Features.Editors.ColorEditor"
            AllowInlineColors = True
            AllowThemeColors = True
            AllowTransparent = True
        End Sub

        Public Property DefaultId As String
        Public Property AllowInlineColors As Boolean
        Public Property AllowThemeColors As Boolean
        Public Property AllowTransparent As Boolean

        ''' <summary>
        ''' The name some callers give AllowTransparent.
        ''' </summary>
        Public Property AllowTransparency As Boolean
            Get
                Return AllowTransparent
            End Get
            Set(value As Boolean)
                AllowTransparent = value
            End Set
        End Property

        Public Property TargetTheme As String
        Public Property Order As Integer
    End Class

    ''' <summary>
    ''' Edits a Boolean; the labels name the two choices when given.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Property, AllowMultiple:=False)>
    Public Class BooleanEditor
        Inherits MicroEditor

        Public Sub New()
            Script = "PDJS.Shared.Features.Editors.BooleanEditor"
        End Sub

        Public Sub New(trueLabel As String, falseLabel As String)
            Me.New()
            Me.TrueLabel = trueLabel
            Me.FalseLabel = falseLabel
        End Sub

        Public Property TrueLabel As String
        Public Property FalseLabel As String
        Public Property Order As Integer
    End Class

    ''' <summary>
    ''' Edits a choice among the items of a list that the feature sends under ListID.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Property, AllowMultiple:=False)>
    Public Class ListEditor
        Inherits MicroEditor

        Public Sub New()
            Script = "PDJS.Shared.Features.Editors.ListEditor"
        End Sub

        Public Sub New(listId As String)
            Me.New()
            Me.ListID = listId
        End Sub

        Public Property ListID As String
    End Class

    ''' <summary>
    ''' A list editor whose items the editor class itself fills, once, when they are first read.
    ''' </summary>
    Public MustInherit Class ListEditorBase
        Inherits MicroEditor

        Private _list As List(Of ListItem)

        Public Sub New()
            Script = "PDJS.Shared.Features.Editors.ListEditor"
        End Sub

        Public ReadOnly Property List As List(Of ListItem)
            Get
                If _list Is Nothing Then
                    Dim items As New List(Of ListItem)
                    PopulateList(items)
                    _list = items
                End If
                Return _list
            End Get
        End Property

        Protected MustOverride Sub PopulateList(list As List(Of ListItem))
    End Class

    ''' <summary>
    ''' One choice of a list editor: the name shown and the value stored.
    ''' </summary>
    Public Class ListItem
        Public Sub New(name As String, Optional value As Object = Nothing)
            Me.Name = name
            Me.Value = value
        End Sub

        Public Property Name As String
        Public Property Value As Object
    End Class

    ''' <summary>
    ''' One item of a list that a feature sends for its editors: the name shown and the value.
    ''' </summary>
    Public Class EditorListItem
        Public Sub New()
        End Sub

        Public Sub New(name As String, value As Object)
            Me.Name = name
            Me.Value = value
        End Sub

        Public Property Name As String
        Public Property Value As Object
    End Class

    Public Class EditorList
        Inherits List(Of EditorListItem)
    End Class

    ''' <summary>
    ''' Selects a rule script; NameProperty is the feature's property that keeps the script's name.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Property, AllowMultiple:=False)>
    Public Class RuleScriptSelectorEditor
        Inherits MicroEditor

        Public Sub New(nameProperty As String)
            Script = "PDJS.Shared.Features.Editors.RuleScriptSelectorEditor"
            Me.NameProperty = nameProperty.CamelCase
        End Sub

        ''' <summary>
        ''' DefaultNameProperty is the feature's property that keeps the name shown when no script
        ''' is chosen (Nothing: none).
        ''' </summary>
        Public Sub New(nameProperty As String, defaultNameProperty As String)
            Me.New(nameProperty)
            If defaultNameProperty IsNot Nothing Then Me.DefaultNameProperty = defaultNameProperty.CamelCase
        End Sub

        Public ReadOnly Property NameProperty As String
        Public ReadOnly Property DefaultNameProperty As String
    End Class

    ''' <summary>
    ''' Selects a resource file; NameProperty is the feature's property that keeps its name,
    ''' Extensions the file kinds offered.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Property, AllowMultiple:=False)>
    Public Class ResourceSelectionEditor
        Inherits MicroEditor

        Public Sub New(nameProperty As String, ParamArray extensions As String())
            Script = "PDJS.Shared.Features.Editors.ResourceSelectionEditor"
            Me.NameProperty = nameProperty.CamelCase
            Me.Extensions = extensions
        End Sub

        Public ReadOnly Property NameProperty As String
        Public ReadOnly Property Extensions As String()
    End Class

    ''' <summary>
    ''' Selects a font size.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Property, AllowMultiple:=False)>
    Public Class FontSizeEditor
        Inherits MicroEditor

        Public Sub New()
            Script = "PDJS.Shared.Features.Editors.FontSizeEditor"
        End Sub
    End Class

    ''' <summary>
    ''' Selects a font by name.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Property, AllowMultiple:=False)>
    Public Class FontNameEditor
        Inherits MicroEditor

        Public Sub New()
            Script = "PDJS.Shared.Features.Editors.FontNameEditor"
        End Sub
    End Class

    ''' <summary>
    ''' Edits a decimal number.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Property, AllowMultiple:=False)>
    Public Class DecimalEditor
        Inherits MicroEditor

        Public Sub New()
            Script = "PDJS.Shared.Features.Editors.DecimalEditor"
        End Sub
    End Class

    ''' <summary>
    ''' Selects a view and edits its state; the value is the view state's id.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Property, AllowMultiple:=False)>
    Public Class ViewEditor
        Inherits MicroEditor

        Public Sub New()
            Script = "PDJS.Shared.Features.Editors.ViewEditor"
        End Sub
    End Class

    ''' <summary>
    ''' Selects a report; NameProperty is the feature's property that keeps the report's name,
    ''' ViewStateProperty the one that keeps the id of the view state its list is shown in.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Property, AllowMultiple:=False)>
    Public Class ReportSelectorEditor
        Inherits MicroEditor

        Public Sub New(nameProperty As String, viewStateProperty As String)
            Script = "PDJS.Shared.Features.Editors.ReportSelectorEditor"
            Me.NameProperty = nameProperty.CamelCase
            Me.ViewStateProperty = viewStateProperty.CamelCase
        End Sub

        Public ReadOnly Property NameProperty As String
        Public ReadOnly Property ViewStateProperty As String
    End Class

    ''' <summary>
    ''' Edits the display format of a value, a FormatEditorDTO: its type says which formats fit.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Property, AllowMultiple:=False)>
    Public Class FormatEditor
        Inherits MicroEditor

        Public Sub New()
            Script = "PDJS.Shared.Features.Editors.FormatEditor"
        End Sub

        ''' <summary>
        ''' A format string, the kind of value it formats and, for decimals, the digits after the
        ''' point.
        ''' </summary>
        Public Class FormatEditorDTO

            Public Enum FormatType
                [Integer]
                [Decimal]
                DateTime
                [Date]
                Int32
                Int64
            End Enum

            Public Sub New()
            End Sub

            Public Sub New(type As FormatType, scale As Integer)
                Me.Type = type
                Me.Scale = scale
            End Sub

            Public Property Format As String
            Public Property Type As FormatType
            Public Property Scale As Integer
        End Class
    End Class

End Namespace
