Imports System.Text
Imports System.IO
Imports Sydatra.Data.Entities
Imports Sydatra.Data
Imports Sydatra.Data.Audit
Imports System.Xml
Imports LorroZa.Services.Rules
Imports LorroZa.Services.Canvas
Imports System.Xml.Linq
Imports Sydatra.Core

Namespace Rules

    ''' <summary>
    ''' defines a business rule (aka script)
    ''' </summary>
    <Auditable()> _
    Public Class RuleScript : Inherits ElementBase(Of RuleScript, Guid)

#Region " Constants "

        ''' <summary>
        ''' the file extension used for rules
        ''' </summary>
        Public Const EXTENSION As String = ".rules"

#End Region

#Region " Enumerations "

        ''' <summary>
        ''' legal values for reference types
        ''' </summary>
        <Flags()> _
        Public Enum ReferenceType
            ''' <summary>
            ''' Values are powers of two so they can be combined. For example, 5 means both
            ''' RuleScript and Report.
            ''' </summary>
            None = 0
            RuleScript = 1
            Canvas = 2
            Report = 4
            ' Other name that the callers use.
            Script = RuleScript
        End Enum

#End Region

#Region " Private Members "

        ''' <summary>
        ''' backing field
        ''' </summary>
        Private _tags As Tags.TagSet

        ''' <summary>
        ''' backing field
        ''' </summary>
        Private _Category As String

        ''' <summary>
        ''' backing field
        ''' </summary>
        Private _IsBuiltIn As Boolean

#End Region

#Region " Public Properties "

        ''' <summary>
        ''' Gets or sets the category.
        ''' </summary>
        <Auditable()>
        Public Overridable Property Category() As String
            Get
                Return _Category
            End Get
            Set(ByVal value As String)
                _Category = value
            End Set
        End Property

        ''' <summary>
        ''' indicates if the script is a builtin version or can be customized
        ''' </summary>
        <Auditable()>
        Public Overridable Property IsBuiltIn() As Boolean
            Get
                Return _IsBuiltIn
            End Get
            Set(ByVal value As Boolean)
                _IsBuiltIn = value
            End Set
        End Property

        ''' <summary>
        ''' returns true only if the content exists and has some data in it
        ''' </summary>
        Public Overridable ReadOnly Property HasContent() As Boolean
            Get
                ' Nothing and a zero-length array both count as no content.
                Return Me.Content IsNot Nothing AndAlso Me.Content.Length > 0
            End Get
        End Property

        ''' <summary>
        ''' Gets the content.
        ''' </summary>
        <Auditable()>
        Protected Overridable Property Content() As Byte()
            Get
                Return _Content
            End Get
            Set(ByVal value As Byte())
                ' Assigning here does not refresh ContentXML. SetContent is the place that keeps
                ' the two in step.
                _Content = value
            End Set
        End Property
        Private _Content As Byte()

        ''' <summary>
        ''' gets an in-memory copy of the content that is more easily presented over services
        ''' </summary>
        ''' <remarks>we are using a string rather than a preserialized XDocument object because:
        '''       - it is more efficient than serializing on demand
        '''       - NHibernate does not support the XDocument type
        ''' </remarks>
        Protected Overridable Property ContentXML() As String
            Get
                Return _ContentXML
            End Get
            Set(ByVal value As String)
                _ContentXML = value
            End Set
        End Property
        Private _ContentXML As String

        ''' <summary>
        ''' indicates if this AST is a component (it fragment of a larger AST)
        ''' </summary>
        <Auditable()>
        Protected Overridable Property IsHidden() As Boolean
            Get
                Return _IsHidden
            End Get
            Set(ByVal value As Boolean)
                _IsHidden = value
            End Set
        End Property
        Private _IsHidden As Boolean

        ''' <summary>
        ''' this field is used to track the relative postion in the UI that the AST should be placed
        ''' </summary>
        <Auditable()>
        Protected Overridable Property Sequence1 As Integer
            Get
                Return _Sequence1
            End Get
            Set(ByVal value As Integer)
                _Sequence1 = value
            End Set
        End Property
        Private _Sequence1 As Integer

        ''' <summary>
        ''' this field is used to track the relative postion in the UI that the AST should be placed
        ''' </summary>
        <Auditable()>
        Protected Overridable Property Sequence2 As Integer
            Get
                Return _Sequence2
            End Get
            Set(ByVal value As Integer)
                _Sequence2 = value
            End Set
        End Property
        Private _Sequence2 As Integer

        ''' <summary>
        ''' the set of tags on this element.
        ''' </summary>
        Public Overridable Property Tags As Tags.TagSet
            Get
                If _tags Is Nothing Then
                    ' Created on first read, so Tags never returns Nothing and TagsCSV can always
                    ' format it.
                    _tags = New Tags.TagSet()
                End If
                Return _tags
            End Get
            Protected Set(ByVal value As Tags.TagSet)
                _tags = value
            End Set
        End Property

        ''' <summary>
        ''' exposes the tags as a CSV string for acceptance into NHibernate.
        ''' </summary>
        <Auditable("tags")>
        Protected Overridable Property TagsCSV As String
            Get
                ' Audited under the name "tags" in this CSV form, because the TagSet itself is not
                ' a mapped value.
                Return LorroZa.Core.Tags.TagSet.Format(Me.Tags)
            End Get
            Set(value As String)
                ' Replaces the whole set with the parsed one. Tags held only in the previous set
                ' are not kept.
                Me.Tags = LorroZa.Core.Tags.TagSet.Parse(value)
            End Set
        End Property

#End Region

#Region " Constructors "

        ''' <summary>
        ''' Parameterless constructor for NHibernate, which creates the instance before filling its
        ''' mapped properties. The Overridable members allow NHibernate proxies.
        ''' </summary>
        Protected Sub New()
            MyBase.New()
        End Sub

        Public Sub New(ByVal name As String)
            MyBase.New(name, Nothing)
            ' A new script gets a fresh random Guid. Use the other constructor to keep an existing
            ' identity.
            Me.Id = Guid.NewGuid()
        End Sub

        Public Sub New(ByVal id As Guid, ByVal name As String)
            MyBase.New(name, Nothing)
            Me.Id = id
        End Sub

#End Region

        ''' <summary>
        ''' gets the binary content
        ''' </summary>
        Public Overridable Function GetContent() As Byte()
            Return Content
        End Function

        ''' <summary>
        ''' sets the binary content
        ''' </summary>
        Public Overridable Sub SetContent(ByVal content() As Byte)
            ' Nothing and empty input are both stored as Nothing, so HasContent becomes False and
            ' ContentXML is cleared along with it.
            If content Is Nothing OrElse content.Length = 0 Then
                Me.Content = Nothing
                Me.ContentXML = Nothing
            Else
                ' Content must be assigned before GetStringContent runs, because that call decodes
                ' Me.Content.
                Me.Content = content
                Me.ContentXML = GetStringContent()
            End If
        End Sub

        ''' <summary>
        ''' gets the content as a string
        ''' </summary>
        ''' <remarks>
        ''' when there is no content, an empty string is returned
        ''' </remarks>
        Public Overridable Function GetStringContent() As String
            ' Decodes as UTF-8, the same encoding SetStringContent writes with. No content gives
            ' an empty string, not Nothing.
            Return If(Not Me.HasContent, String.Empty, TextEncoding.UTF8.GetString(Me.Content))
        End Function

        ''' <summary>
        ''' sets the content 
        ''' </summary>
        Public Overridable Sub SetStringContent(ByVal content As String)
            ' Whitespace-only text counts as empty and clears the content. GetStringContent then
            ' returns an empty string rather than the spaces.
            If String.IsNullOrWhiteSpace(content) Then
                Me.SetContent(Nothing)
            Else
                Me.SetContent(TextEncoding.UTF8.GetBytes(content))
            End If
        End Sub

        ''' <summary>
        ''' gets the number of audit entries available
        ''' </summary>
        ''' <remarks>
        ''' 10 is the default retention policy
        ''' </remarks>
        Public Overridable Function GetAuditCount() As Integer
            Return GetQuery("RuleScript.GetAuditCount").
                SetGuid("scriptID", Me.ID).
                UniqueResult(Of Integer)
        End Function

        ''' <summary>
        ''' gets up to the specified number of audit records
        ''' </summary>
        Public Overridable Function GetAuditEvents(ByVal maxResults As Integer) As AuditEntryListDTO
            ' maxResults caps the number of rows the query returns.
            Dim list = GetQuery("RuleScript.GetAuditEvents").
                SetGuid("scriptID", Me.ID).
                SetMaxResults(maxResults).
                TransList(Of AuditEntryDTO)()
            Return New AuditEntryListDTO(list)
        End Function

        ''' <summary>
        ''' gets the dependent types for this script
        ''' </summary>
        Public Overridable Function GetReferenceTypes() As ReferenceType
            Return GetQuery("RuleScript.GetReferenceTypes").
                SetGuid("scriptID", Me.ID).
                Result(Of ReferenceType)()
        End Function

        ''' <summary>
        ''' restores the default content for this script
        ''' </summary>
        Public Overridable Sub ImportDefaultScript()
            ' Goes through SetStringContent, so ContentXML is refreshed and blank default text
            ' clears the content.
            Me.SetStringContent(Application.LoadContent("RuleScript.Default.xml"))
        End Sub

        ''' <summary>
        ''' lists all scripts whose dependencies are on this script
        ''' </summary>
        Public Overridable Function ListReferencesFromScripts() As IList(Of RuleScript)
            Return GetQuery("RuleScript.ListReferencesFromScripts").
                SetGuid("scriptID", Me.ID).
                List(Of RuleScript)()
        End Function

        ''' <summary>
        ''' indicates if a ruleset with the spefied name exists
        ''' </summary>
        Public Shared Function Exists(ByVal name As String) As Boolean
            Return GetQuery("RuleScript.Exists").
                SetString("name", name).
                Exists()
        End Function

        ''' <summary>
        ''' gets the content at a particular point in time
        ''' </summary>
        ''' <param name="auditID">the ID of the audit record to capture the content for</param>
        Public Shared Function GetAuditContent(ByVal auditID As Long) As String
            Dim content() As Byte = GetQuery("RuleScript.GetAuditContent").
                SetInt64("auditID", auditID).
                Result(Of Byte())()
            ' Unlike GetStringContent, a missing audit value gives Nothing rather than an empty
            ' string.
            Return If(content Is Nothing, Nothing, TextEncoding.UTF8.GetString(content))
        End Function

        ''' <summary>
        ''' gets data for exposing on the front end
        ''' </summary>
        ''' <remarks>keys must start with "category.name" pattern.</remarks>
        Public Shared Function GetCanvasReferences() As List(Of CanvasReference)
            Dim list As New List(Of CanvasReference)
            ' Results of both queries are joined into one list, with canvas references first.
            list.AddRange(GetQuery("RuleScript.GetCanvasReferences").TransList(Of CanvasReference)())
            list.AddRange(GetQuery("RuleScript.GetElementReferences").TransList(Of CanvasReference)())
            For Each item As CanvasReference In list
                ' ElementType is overwritten with its display name, so callers receive display
                ' text rather than the stored type value.
                item.ElementType = Canvas.Element.GetDisplayName(item.ElementType)
            Next
            Return list
        End Function

        ''' <summary>
        ''' gets references from canvas script to the specified script
        ''' </summary>
        Public Shared Function GetReferencesFromCanvas(ByVal scriptID As Guid) As CanvasReferenceCollection
            Dim list As IEnumerable(Of CanvasReferenceDTO) = GetQuery("RuleScript.GetReferencesFromCanvas").
                SetGuid("scriptID", scriptID).
                TransList(Of CanvasReferenceDTO)()
            Return New CanvasReferenceCollection(list)
        End Function

        ''' <summary>
        ''' gets references from scripts to the specified script
        ''' </summary>
        Public Shared Function GetReferencesFromScripts(ByVal scriptID As Guid) As ScriptReferenceCollection
            Dim list As IEnumerable(Of ScriptReferenceDTO) = GetQuery("RuleScript.GetReferencesFromScripts").
                SetGuid("scriptID", scriptID).
                TransList(Of ScriptReferenceDTO)()
            Return New ScriptReferenceCollection(list)
        End Function

        ''' <summary>
        ''' gets references to scripts from the specified script
        ''' </summary>
        Public Shared Function GetReferencesToScripts(ByVal scriptID As Guid) As ScriptReferenceCollection
            Dim list As IEnumerable(Of ScriptReferenceDTO) = GetQuery("RuleScript.GetReferencesToScripts").
                SetGuid("scriptID", scriptID).
                TransList(Of ScriptReferenceDTO)()
            Return New ScriptReferenceCollection(list)
        End Function

        ''' <summary>
        ''' indicates if the specified category is legal
        ''' </summary>
        Public Shared Function IsValidCategory(ByVal cat As String) As Boolean
            ' A category containing any character reported by Path.GetInvalidFileNameChars is
            ' rejected, and an empty string passes. Passing Nothing throws, since Intersect needs
            ' a sequence.
            Return Not cat.Intersect(Path.GetInvalidFileNameChars()).Any()
        End Function

        ''' <summary>
        ''' indicates if the name is legal
        ''' </summary>
        ''' <remarks>
        ''' checks for legal key
        ''' </remarks>
        Public Shared Function IsValidName(ByVal name As String) As Boolean
            ' Applies the same rule as IsValidCategory to the name.
            Return Not name.Intersect(Path.GetInvalidFileNameChars()).Any()
        End Function

        ''' <summary>
        ''' lists all rule sets
        ''' </summary>
        Public Shared Function List() As IList(Of RuleScript)

            Return GetQuery("RuleScript.List").
                List(Of RuleScript)()

        End Function

        ''' <summary>
        ''' lists all event rule sets
        ''' </summary>
        Public Shared Function ListEvents() As IList(Of RuleScript)

            Return GetQuery("RuleScript.ListEvents").
                List(Of RuleScript)()

        End Function

        ''' <summary>
        ''' lists all rule sets that are designated as root scripts for the system
        ''' </summary>
        Public Shared Function ListRoots() As IList(Of RuleScript)

            Return GetQuery("RuleScript.ListRoots").
                List(Of RuleScript)()

        End Function

        ''' <summary>
        ''' loads a rule set from the database
        ''' </summary>
        Public Overloads Shared Function Load(ByVal name As String) As RuleScript

            ' Looks up a script by name, the same key that Exists checks.
            Return GetQuery("RuleScript.Load").
                SetString("name", name).
                Result(Of RuleScript)()

        End Function

    End Class

End Namespace
