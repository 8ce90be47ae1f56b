' Describes a prompt. PromptDTO holds cancel, alert and error flags, a mode, type, title and
' message, a rollback flag, its context and a list of options. PromptContextDTO carries optional
' entity, row and list-extension IDs with named values. Each PromptOptionDTO has a label and
' detail plus an optional entity, folder, URL and a PromptScriptDTO that gives a script name with
' one context ID and value. Options are written as repeated Option elements.
Imports System.Runtime.Serialization

Namespace Rules
  <DataContract([Namespace]:="http://schemas.garvira.com/v5.3.0/services")>
  Public NotInheritable Class PromptDTO

    <DataMember()> _
    Public Property AllowCancel As Boolean

    <DataMember()> _
    Public Property AllowOnAlert As Boolean

    <DataMember()> _
    Public Property AllowOnError As Boolean

    <DataMember()> _
    Public Property Context As PromptContextDTO

    <DataMember()> _
    Public Property Mode As String

    <DataMember()> _
    Public Property Type As String

    <DataMember()> _
    Public Property Title As String

    <DataMember()> _
    Public Property Message As String

    ''' <summary>
    ''' Created empty only by the constructor, so a deserialized prompt with no Options element has
    ''' Nothing here.
    ''' </summary>
    <DataMember()> _
    Public Property Options As New PromptOptionCollection()

    <DataMember()> _
    Public Property Rollback As Boolean

  End Class

  <DataContract([Namespace]:="http://schemas.garvira.com/v5.3.0/services")>
  Public NotInheritable Class PromptContextDTO

    <DataMember()> _
    Public Property EntityID As Integer?

    <DataMember()> _
    Public Property RowID As Integer?

    <DataMember()> _
    Public Property ListExtensionID As Integer?

    ''' <summary>
    ''' Has no initializer, so Values stays Nothing until it is assigned or read from a message.
    ''' </summary>
    <DataMember()> _
    Public Property Values As ContextValueCollection

  End Class

  <CollectionDataContract([Namespace]:="http://schemas.garvira.com/v5.3.0/services", ItemName:="Option")>
  Public NotInheritable Class PromptOptionCollection
    Inherits List(Of PromptOptionDTO)

    Public Sub New()
      MyBase.New()
    End Sub

    ''' <summary>
    ''' Copies the supplied options into the new collection.
    ''' </summary>
    Public Sub New(items As IEnumerable(Of PromptOptionDTO))
      MyBase.New(items)
    End Sub

  End Class

  <DataContract([Namespace]:="http://schemas.garvira.com/v5.3.0/services")>
  Public NotInheritable Class PromptOptionDTO

    <DataMember()> _
    Public Property Label As String

    <DataMember()> _
    Public Property Detail As String

    <DataMember()> _
    Public Property EntityID As Integer?

    <DataMember()> _
    Public Property FolderID As Integer?

    <DataMember()> _
    Public Property Script As PromptScriptDTO

    <DataMember()> _
    Public Property URL As String

  End Class

  <DataContract([Namespace]:="http://schemas.garvira.com/v5.3.0/services")>
  Public NotInheritable Class PromptScriptDTO

    <DataMember()> _
    Public Property Name As String

    <DataMember()> _
    Public Property ContextID As String

    <DataMember()> _
    Public Property ContextValue As String

  End Class
End Namespace
