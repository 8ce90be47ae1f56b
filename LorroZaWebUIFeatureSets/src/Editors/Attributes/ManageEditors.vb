Imports Sydatra.Client.Extensions

Namespace Editors

    ''' <summary>
    ''' Edits a longer text in a box of several lines; Max limits its length (0: no limit), Height
    ''' is the box's height in pixels (0: the client's own), AllowDataTags lets the user put data
    ''' tags in it.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Property, AllowMultiple:=False)>
    Public Class TextAreaEditor
        Inherits MicroEditor

        Public Sub New()
            Script = "PDJS.Shared.Features.Editors.TextAreaEditor"
        End Sub

        Public Property Max As Integer
        Public Property Height As Integer
        Public Property AllowDataTags As Boolean
    End Class

    ''' <summary>
    ''' Edits a password: the value is never shown.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Property, AllowMultiple:=False)>
    Public Class PasswordEditor
        Inherits MicroEditor

        Public Sub New()
            Script = "PDJS.Shared.Features.Editors.PasswordEditor"
        End Sub
    End Class

    ''' <summary>
    ''' Selects an icon; the value is the icon's name.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Property, AllowMultiple:=False)>
    Public Class IconEditor
        Inherits MicroEditor

        Public Sub New()
            Script = "PDJS.Shared.Features.Editors.IconEditor"
        End Sub
    End Class

    ''' <summary>
    ''' Edits a date; EmptyText is shown while the value is empty (Now, Never...).
    ''' </summary>
    <AttributeUsage(AttributeTargets.Property, AllowMultiple:=False)>
    Public Class DateEditor
        Inherits MicroEditor

        Public Sub New()
            Script = "PDJS.Shared.Features.Editors.DateEditor"
        End Sub

        Public Sub New(emptyText As String)
            Me.New()
            Me.EmptyText = emptyText
        End Sub

        Public ReadOnly Property EmptyText As String
    End Class

    ''' <summary>
    ''' Edits a time of day held in two of the feature's properties, the hour's and the minute's.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Property, AllowMultiple:=False)>
    Public Class TimeEditor
        Inherits MicroEditor

        Public Sub New(hourProperty As String, minuteProperty As String)
            Script = "PDJS.Shared.Features.Editors.TimeEditor"
            Me.HourProperty = hourProperty.CamelCase
            Me.MinuteProperty = minuteProperty.CamelCase
        End Sub

        Public ReadOnly Property HourProperty As String
        Public ReadOnly Property MinuteProperty As String
    End Class

    ''' <summary>
    ''' Selects a user or a group; DefaultTextProperty is the feature's property that keeps the
    ''' text shown when none is chosen, SelectionType which kinds are offered.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Property, AllowMultiple:=False)>
    Public Class IdentitySelectionEditor
        Inherits MicroEditor

        Private _defaultTextProperty As String

        Public Sub New()
            Script = "PDJS.Shared.Features.Editors.IdentitySelectionEditor"
        End Sub

        Public Property DefaultTextProperty As String
            Get
                Return _defaultTextProperty
            End Get
            Set(value As String)
                _defaultTextProperty = value?.CamelCase
            End Set
        End Property

        Public Property SelectionType As IdentitySelectionType
    End Class

    ''' <summary>
    ''' Selects a licence type for a user.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Property, AllowMultiple:=False)>
    Public Class LicenseTypeEditor
        Inherits MicroEditor

        Public Sub New()
            Script = "PDJS.Shared.Features.Editors.LicenseTypeEditor"
        End Sub
    End Class

    ''' <summary>
    ''' Selects a tag expression, or one of the lists (Everyone, Administrators) instead; the four
    ''' names are the feature's properties that keep the expression's id and name, the list's
    ''' items and whether the Administrators list is chosen.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Property, AllowMultiple:=False)>
    Public Class ExpressionOrListEditor
        Inherits MicroEditor

        Public Sub New(idProperty As String, nameProperty As String, listProperty As String, adminOnlyProperty As String)
            Script = "PDJS.Shared.Features.Editors.ExpressionOrListEditor"
            Me.IdProperty = idProperty.CamelCase
            Me.NameProperty = nameProperty.CamelCase
            Me.ListProperty = listProperty.CamelCase
            Me.AdminOnlyProperty = adminOnlyProperty.CamelCase
        End Sub

        Public ReadOnly Property IdProperty As String
        Public ReadOnly Property NameProperty As String
        Public ReadOnly Property ListProperty As String
        Public ReadOnly Property AdminOnlyProperty As String
    End Class

    ''' <summary>
    ''' Selects a document type; the two names are the feature's properties that keep the chosen
    ''' type's name and the name shown when none is chosen.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Property, AllowMultiple:=False)>
    Public Class DocumentTypeSelectorEditor
        Inherits MicroEditor

        Public Sub New(nameProperty As String, fallbackNameProperty As String)
            Script = "PDJS.Shared.Features.Editors.DocumentTypeSelectorEditor"
            Me.NameProperty = nameProperty.CamelCase
            Me.FallbackNameProperty = fallbackNameProperty.CamelCase
        End Sub

        Public ReadOnly Property NameProperty As String
        Public ReadOnly Property FallbackNameProperty As String
    End Class

    ''' <summary>
    ''' Selects a resource file; ResourceNameProperty is the feature's property that keeps its
    ''' name, Extensions the file kinds offered.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Property, AllowMultiple:=False)>
    Public Class ResourceSelectorEditor
        Inherits MicroEditor

        Private _resourceNameProperty As String

        Public Sub New()
            Script = "PDJS.Shared.Features.Editors.ResourceSelectorEditor"
        End Sub

        Public Property Extensions As String()

        Public Property ResourceNameProperty As String
            Get
                Return _resourceNameProperty
            End Get
            Set(value As String)
                _resourceNameProperty = value?.CamelCase
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Uploads a file; FileNameProperty is the feature's property that keeps the file's name.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Property, AllowMultiple:=False)>
    Public Class FileUploadEditor
        Inherits MicroEditor

        Private _fileNameProperty As String

        Public Sub New()
            Script = "PDJS.Shared.Features.Editors.FileUploadEditor"
        End Sub

        Public Property FileNameProperty As String
            Get
                Return _fileNameProperty
            End Get
            Set(value As String)
                _fileNameProperty = value?.CamelCase
            End Set
        End Property
    End Class

    ''' <summary>
    ''' A list of choices shown all at once, several of which may be checked; the editor class
    ''' itself fills the items, once, when they are first read.
    ''' </summary>
    Public MustInherit Class ListViewEditorBase
        Inherits MicroEditor

        Private _list As List(Of ListViewItem)

        Public Sub New()
            Script = "PDJS.Shared.Features.Editors.ListViewEditor"
        End Sub

        Public Property Height As Integer
        Public Property ValueType As ListViewEditorValueType

        Public ReadOnly Property List As List(Of ListViewItem)
            Get
                If _list Is Nothing Then
                    Dim items As New List(Of ListViewItem)
                    PopulateList(items)
                    _list = items
                End If
                Return _list
            End Get
        End Property

        Protected MustOverride Sub PopulateList(list As List(Of ListViewItem))
    End Class

    ''' <summary>
    ''' One choice of a list view editor: the label shown and the value stored.
    ''' </summary>
    Public Class ListViewItem
        Public Property Label As String
        Public Property Value As Object
    End Class

    ''' <summary>
    ''' Shows a list of items, each by the two fields named (the text and the icon), for the
    ''' user to choose among; a subclass sets its own Script.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Property, AllowMultiple:=False)>
    Public Class DisplayedList
        Inherits MicroEditor

        Public Sub New(textField As String, iconField As String)
            Script = "PDJS.Shared.Features.Editors.DisplayedList"
            Me.TextField = textField
            Me.IconField = iconField
        End Sub

        Public ReadOnly Property TextField As String
        Public ReadOnly Property IconField As String
    End Class

End Namespace

Namespace Editors.Modifiers

    ''' <summary>
    ''' The group the editor shows in.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Property, AllowMultiple:=False)>
    Public Class Category
        Inherits Categorize

        Public Sub New(name As String)
            MyBase.New(name)
        End Sub
    End Class

    ''' <summary>
    ''' The editor's label, given in place of the feature's resources, and its description.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Property, AllowMultiple:=False)>
    Public Class Label
        Inherits EditorModifier

        Public Sub New(text As String)
            Me.Text = text
        End Sub

        ''' <summary>
        ''' With the description shown beside the label.
        ''' </summary>
        Public Sub New(text As String, description As String)
            Me.New(text)
            Me.Description = description
        End Sub

        Public ReadOnly Property Text As String
        Public ReadOnly Property Description As String

        Public Overrides Sub Apply(args As EditorModifierEventArgs)
            args.Editor.Attributes.SetValue("__label", Text)
            If Description IsNot Nothing Then args.Editor.Attributes.SetValue("__description", Description)
        End Sub
    End Class

    ''' <summary>
    ''' The editor's value is a custom id: letters, digits and underscores, not starting with a
    ''' digit.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Property, AllowMultiple:=False)>
    Public Class CustomId
        Inherits EditorModifier

        Public Overrides Sub Apply(args As EditorModifierEventArgs)
            args.Editor.Attributes.SetValue("__customId", True)
        End Sub
    End Class

    ''' <summary>
    ''' The editor's value is an e-mail address; AllowDisplayName also takes "Name &lt;address&gt;".
    ''' </summary>
    <AttributeUsage(AttributeTargets.Property, AllowMultiple:=False)>
    Public Class EmailAddress
        Inherits EditorModifier

        Public Property AllowDisplayName As Boolean

        Public Overrides Sub Apply(args As EditorModifierEventArgs)
            args.Editor.Attributes.SetValue("__email", If(AllowDisplayName, "displayName", "address"))
        End Sub
    End Class

    ''' <summary>
    ''' The editor's value must match the pattern; ErrorMessage is shown when it does not.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Property, AllowMultiple:=False)>
    Public Class RegularExpression
        Inherits EditorModifier

        Public Sub New(pattern As String)
            Me.Pattern = pattern
        End Sub

        Public ReadOnly Property Pattern As String
        Public Property ErrorMessage As String
        Public Property CaseInsensitive As Boolean

        Public Overrides Sub Apply(args As EditorModifierEventArgs)
            args.Editor.Attributes.SetValue("__pattern", Pattern)
            args.Editor.Attributes.SetValue("__patternFlags", If(CaseInsensitive, "i", ""))
            If ErrorMessage IsNot Nothing Then args.Editor.Attributes.SetValue("__patternMessage", ErrorMessage)
        End Sub
    End Class

End Namespace
