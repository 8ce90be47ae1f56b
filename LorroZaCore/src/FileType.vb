' Audited entity for a file type, keyed by its extension string. LoadOrCreate trims the extension,
' loads the matching type or persists a new one with default name, MIME type and icon. File uses
' this when it is created and when it is renamed. Extension is stored as the Id itself.
Imports Sydatra.Core.Audit
Imports Sydatra.Data.Audit
Imports Sydatra.Data.Entities

<Auditable()> _
Public Class FileType
    Inherits AuditInfoBase(Of FileType, String)

#Region " Constants "

    Private Const DEFAULT_ICON As String = "DOCUMENT.PNG"
    Private Const DEFAULT_MIME_TYPE As String = "application/octet-stream"

#End Region

#Region " Properties "

    Public Overrides Property Id As String
        Get
            Return MyBase.Id
        End Get
        Protected Set(value As String)
            MyBase.Id = value
        End Set
    End Property

    <Auditable()>
    Public Overridable Property Extension As String
        Get
            ' Extension and Id are the same value, so changing one changes the entity key.
            Return Id
        End Get
        Protected Set(value As String)
            Id = value
        End Set
    End Property

    Private _name As String
    <Auditable()>
    Public Overridable Property Name As String
        Get
            Return _name
        End Get
        Set(value As String)
            _name = value
        End Set
    End Property

    Private _icon As String
    <Auditable()>
    Public Overridable Property Icon As String
        Get
            ' A blank stored icon reads as Nothing, the same way the setter stores blank input.
            If String.IsNullOrWhiteSpace(_icon) Then
                Return Nothing
            End If

            Return _icon
        End Get
        Set(value As String)
            If String.IsNullOrWhiteSpace(value) Then
                _icon = Nothing
                Exit Property
            End If

            _icon = value
        End Set
    End Property

    Private _mimeType As String
    <Auditable()>
    Public Overridable Property MimeType As String
        Get
            Return _mimeType
        End Get
        Set(value As String)
            _mimeType = value
        End Set
    End Property

    <Auditable()>
    Protected Overridable Property IsBuiltIn As Boolean

    <Auditable()>
    Protected Overridable Property IsTextFile As Boolean

#End Region

#Region " Constructors "


    Protected Sub New()
    End Sub

    Private Sub New(ext As String, Optional name As String = Nothing,
                    Optional mimeType As String = Nothing, Optional icon As String = Nothing)

        If ext Is Nothing Then Throw New ArgumentNullException("ext")

        Me.Extension = ext

        If name IsNot Nothing Then
            Me.Name = name
        ElseIf ext.Length > 1 Then
            Me.Name = ext.Substring(1).ToUpper & " File"
        Else
            Me.Name = "File"
        End If

        Me.MimeType = If(mimeType, DEFAULT_MIME_TYPE)
        Me.Icon = If(icon, DEFAULT_ICON)

    End Sub

#End Region

#Region " Methods "

    Private Shared ReadOnly _lock As New Object
    Friend Shared Function LoadOrCreate(ext As String) As FileType
        If ext Is Nothing Then Throw New ArgumentNullException("ext")

        ' Only surrounding whitespace is removed; the letter case is kept as passed.
        ext = ext.Trim

        ' The lock keeps two threads in this process from persisting the same new extension twice.
        SyncLock _lock
            Dim ftype As FileType = Load(ext)
            If ftype Is Nothing Then
                ftype = New FileType(ext)
                ftype.Persist()
            End If

            Return ftype
        End SyncLock
    End Function

#End Region

End Class
