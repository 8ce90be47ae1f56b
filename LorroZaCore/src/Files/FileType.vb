' Represents a file type keyed by its extension string, where Extension is simply another name for
' the Id. LoadOrCreate is the factory: it trims the extension, then, under a shared lock, loads
' the existing type or builds and persists a new one with a derived display name and the default
' MIME type and icon. The lock keeps two threads in this process that ask for the same new
' extension from both creating it.
Imports Sydatra.Data.Entities
Imports Sydatra.Data.Audit

Namespace Files

   <Auditable()> Public Class FileType
      Inherits AuditInfoBase(Of FileType, String)

#Region " Constants "

      Private Const DEFAULT_ICON As String = "DOCUMENT.PNG"
      Private Const DEFAULT_MIME_TYPE As String = "application/octet-stream"

#End Region

#Region " Properties "

      Private _name As String
      Private _icon As String
      Private _mimeType As String

      Public Overrides Property Id() As String
         Get
            Return MyBase.Id
         End Get
         Protected Set(ByVal value As String)
            MyBase.Id = value
         End Set
      End Property

      <Auditable()>
      Public Overridable Property Extension As String
         Get
            Return Me.Id
         End Get
         Protected Set(value As String)
            Me.Id = value
         End Set
      End Property

      <Auditable()>
      Public Overridable Property Name As String
         Get
            Return _name
         End Get
         Set(value As String)
            _name = value
         End Set
      End Property

      <Auditable()>
      Public Overridable Property Icon As String
         Get
            ' Blank or whitespace icons become Nothing on both get and set.
            Return If(String.IsNullOrWhiteSpace(_icon), Nothing, _icon)
         End Get
         Set(value As String)
            If String.IsNullOrWhiteSpace(value) Then
               _icon = Nothing
            Else
               _icon = value
            End If
         End Set
      End Property

      <Auditable()>
      Public Overridable Property MimeType As String
         Get
            Return _mimeType
         End Get
         Set(value As String)
            _mimeType = value
         End Set
      End Property

      Private _IsBuiltIn As Boolean

      <Auditable()>
      Protected Overridable Property IsBuiltIn As Boolean
         Get
            Return _IsBuiltIn
         End Get
         Set(ByVal value As Boolean)
            _IsBuiltIn = value
         End Set
      End Property

      Private _IsTextFile As Boolean

      <Auditable()> _
      Protected Overridable Property IsTextFile As Boolean
         Get
            Return _IsTextFile
         End Get
         Set(ByVal value As Boolean)
            _IsTextFile = value
         End Set
      End Property

#End Region

#Region " Constructors "

      Protected Sub New()
         MyBase.New()
      End Sub

      Private Sub New(ext As String, Optional name As String = Nothing, Optional mimeType As String = Nothing, Optional icon As String = Nothing)
         MyBase.New()

         If ext Is Nothing Then
            Throw New ArgumentNullException("ext")
         End If

         Me.Extension = ext
         If name IsNot Nothing Then
            Me.Name = name
         ElseIf ext.Length > 1 Then
            ' The display name drops the first character and upper-cases the rest, so ".pdf"
            ' becomes "PDF File"; a one-character or empty extension gets just "File".
            Me.Name = ext.Substring(1).ToUpper() & " File"
         Else
            Me.Name = "File"
         End If
         ' Passing Nothing for the MIME type or icon falls back to the defaults; a blank icon
         ' still ends up Nothing through the Icon setter.
         Me.MimeType = If(mimeType, DEFAULT_MIME_TYPE)
         Me.Icon = If(icon, DEFAULT_ICON)
      End Sub

#End Region

      Private Shared ReadOnly _lock As New Object()

      Friend Shared Function LoadOrCreate(ext As String) As FileType
         If ext Is Nothing Then Throw New ArgumentNullException("ext")
         ' Trimming before the lookup means " .txt" and ".txt" resolve to the same record; an
         ' empty string is accepted and gives a type named "File".
         ext = ext.Trim()

         SyncLock _lock
            Dim ftype = Load(ext)
            If ftype Is Nothing Then
               ftype = New FileType(ext)
               ftype.Persist()
            End If
            Return ftype
         End SyncLock
      End Function

   End Class

End Namespace
