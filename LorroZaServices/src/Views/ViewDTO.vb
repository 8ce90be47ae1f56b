Imports System.Runtime.Serialization

Namespace Views

  ''' <summary>
  ''' Represents a view.
  ''' </summary>
  <DataContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services", Name:="View")>
  Public NotInheritable Class ViewDTO

    ''' <summary>
    ''' Gets or sets the view ID.
    ''' </summary>
    <DataMember()>
    Public Property Id As Integer?

    ''' <summary>
    ''' Gets or sets the custom ID.
    ''' </summary>
    <DataMember()>
    Public Property CustomId As String

    ''' <summary>
    ''' Gets or sets the view category.
    ''' </summary>
    <DataMember()>
    Public Property Category As String

    ''' <summary>
    ''' Gets or sets the view name.
    ''' </summary>
    <DataMember()>
    Public Property Name As String

    ''' <summary>
    ''' Gets or sets the view description.
    ''' </summary>
    <DataMember()>
    Public Property Description As String

    ''' <summary>
    ''' Gets or sets the value indicating whether the view is built-in.
    ''' </summary>
    <DataMember()>
    Public Property IsBuiltIn As Boolean

    ''' <summary>
    ''' Gets or sets the value indicating whether the view is public.
    ''' </summary>
    <DataMember()>
    Public Property IsPublic As Boolean

    ''' <summary>
    ''' Gets or sets the value indicating whether the view is shortcut.
    ''' </summary>
    <DataMember()>
    Public Property IsShortcut As Boolean

    ''' <summary>
    ''' Gets or sets the value indicating whether the view is system.
    ''' </summary>
    <DataMember()>
    Public Property IsSystem As Boolean

    ''' <summary>
    ''' Gets or sets the template view ID.
    ''' </summary>
    <DataMember()>
    Public Property TemplateId As Integer?

    ''' <summary>
    ''' Gets or sets the user that created the view.
    ''' </summary>
    <DataMember()>
    Public Property CreatedBy As String

    ''' <summary>
    ''' Gets or sets the date/time of view creation.
    ''' </summary>
    <DataMember()>
    Public Property CreatedDate As Date?

    ''' <summary>
    ''' Gets or sets the user that last modified the view.
    ''' </summary>
    <DataMember()>
    Public Property ChangedBy As String

    ''' <summary>
    ''' Gets or sets the date/time of last view modification.
    ''' </summary>
    <DataMember()>
    Public Property ChangedDate As Date?

  End Class

End Namespace
