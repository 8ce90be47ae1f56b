' Setting entity loaded through the data session, with reads going through a shared static cache
' keyed by setting id. Typed helpers turn booleans, integers, enums and data-contract objects into
' strings and pass them through GetStringValue and SetStringValue, which load the entity and use
' StringValue. GetValue turns the stored form into plain text by decrypting and Base64-decoding as
' flagged, and SetValue does the reverse, storing Nothing instead of a value equal to the default.
' Reads fill the cache and writes evict the entry, both under a lock on the cache. Init hands
' Crypto two stored values.
Imports Sydatra.Core.Internals
Imports Sydatra.Core.Security
Imports Sydatra.Data
Imports Sydatra.Data.Entities
Imports Sydatra.Services
Imports LorroZa.Services.Security
Imports LorroZa.Services.Settings

Imports System.IO
Imports System.Text

Namespace Settings
Public Class SystemSetting
  Inherits AuditInfoBase(Of SystemSetting, String)

  Private Const SID1 As String = "5B4EF448-5602-45B1-9873-FF4CECB50167"
  Private Const SID2 As String = "2D1211E9-B4A3-45F9-A573-50B96D59340E"

  Private _category As String
  Private _name As String
  Private _desc As String
  Private _dataType As SettingDataType
  Private _displayValue As String
  Private _isAssignable As Boolean
  Private _isCached As Boolean
  Private _isEncrypted As Boolean
  Private _isRestricted As Boolean
  Private _uiSettings As String

  ''' <summary>
  ''' Holds decoded values by id. An entry may be Nothing, which still counts as a hit in
  ''' GetStringValue.
  ''' </summary>
  Private Shared ReadOnly ValueCache As New Dictionary(Of String, String)

  Public Overridable Property Category As String
    Get
      Return _category
    End Get
    Protected Set(value As String)
      _category = value
    End Set
  End Property

  Public Overridable Property Name As String
    Get
      Return _name
    End Get
    Protected Set(value As String)
      _name = value
    End Set
  End Property

  Public Overridable Property Description As String
    Get
      Return _desc
    End Get
    Protected Set(value As String)
      _desc = value
    End Set
  End Property

  Public Overridable Property DataType As SettingDataType
    Get
      Return _dataType
    End Get
    Protected Set(value As SettingDataType)
      _dataType = value
    End Set
  End Property

  Public Overridable Property DisplayValue As String
    Get
      Return _displayValue
    End Get
    Protected Set(value As String)
      _displayValue = value
    End Set
  End Property

  Public Overridable Property UiSettings As String
    Get
      Return _uiSettings
    End Get
    Protected Set(value As String)
      _uiSettings = value
    End Set
  End Property

  Public Overridable Property IsAssignable As Boolean
    Get
      Return _isAssignable
    End Get
    Protected Set(value As Boolean)
      _isAssignable = value
    End Set
  End Property

  Public Overridable Property IsCached As Boolean
    Get
      Return _isCached
    End Get
    Protected Set(value As Boolean)
      _isCached = value
    End Set
  End Property

  Public Overridable Property IsEncrypted As Boolean
    Get
      Return _isEncrypted
    End Get
    Protected Set(value As Boolean)
      _isEncrypted = value
    End Set
  End Property

  Public Overridable Property IsRestricted As Boolean
    Get
      Return _isRestricted
    End Get
    Protected Set(value As Boolean)
      _isRestricted = value
    End Set
  End Property

  ''' <summary>
  ''' Falls back to Id when Name is Nothing.
  ''' </summary>
  Public Overridable ReadOnly Property Label As String
    Get
      Return If(Name, Id)
    End Get
  End Property

  Public Overridable Property StringValue As String
    Get
      Return GetValue()
    End Get
    Set(val As String)
      SetValue(val)
    End Set
  End Property

  ''' <summary>
  ''' The stored form, which may be Base64, encrypted or both. Nothing means the setting uses
  ''' DefaultValue.
  ''' </summary>
  Protected Overridable Property CurrentValue As String
  Protected Overridable Property DefaultValue As String

  Protected Overridable Property IsExported As Boolean
  Protected Overridable Property IsHidden As Boolean
  Protected Overridable Property IsMarkup As Boolean
  Protected Overridable Property IsXML As Boolean

  ''' <summary>
  ''' Protected, so callers obtain instances through Load and List rather than constructing them.
  ''' </summary>
  Protected Sub New()
  End Sub

  ' Initialize values from the database

  Public Shared Sub Init()
    ' Crypto.Init receives both stored values and a callback that writes new values back under the
    ' same ids. An empty Application.ID is then replaced with a new GUID.
    Dim val1 = GetStringValue(SID1)
    Dim val2 = GetStringValue(SID2)
    Crypto.Init(val1, val2, Sub(v1, v2)
                              SetStringValue(SID1, v1)
                              SetStringValue(SID2, v2)
                            End Sub)

    If String.IsNullOrWhiteSpace(Application.ID) Then
      Application.ID = Guid.NewGuid().ToString()
    End If
  End Sub

  ' Handle System Setting

  Public Shared Function Load(id As String, Optional safe As Boolean = False) As SystemSetting
    ' With safe False, a missing id throws ArgumentException. With safe True, the caller gets
    ' Nothing.
    Dim setting = CurrentSession.Load(Of SystemSetting)(id)
    If setting Is Nothing AndAlso safe = False Then Throw New ArgumentException($"System Setting not found: {id}")
    Return setting
  End Function

  ' System Value

  Public Shared Function GetBooleanValue(id As String) As Boolean
    Return CBool(GetStringValue(id))
  End Function

  Public Shared Sub SetBooleanValue(id As String, value As Boolean)
    SetStringValue(id, CStr(value))
  End Sub

  Public Shared Function GetIntegerValue(id As String) As Integer
    Return CInt(GetStringValue(id))
  End Function

  Public Shared Sub SetIntegerValue(id As String, value As Integer)
    SetStringValue(id, CStr(value))
  End Sub

  ''' <summary>
  ''' Parsing ignores case, so lowercase text of a member name still matches. A blank or
  ''' unrecognized stored value yields def.
  ''' </summary>
  Public Shared Function GetEnumValue(Of T As Structure)(id As String, [def] As T) As T
    Dim val As String = GetStringValue(id)
    If String.IsNullOrWhiteSpace(val) Then Return [def]
    Dim res As T = [def]
    If Not [Enum].TryParse(val, True, res) Then res = [def]
    Return res
  End Function

  Public Shared Sub SetEnumValue(Of T As Structure)(id As String, value As T)
    SetStringValue(id, value.ToString())
  End Sub

  ''' <summary>
  ''' A blank stored value gives New T, so setting classes get their constructor defaults. Otherwise
  ''' the XML is deserialized.
  ''' </summary>
  Public Shared Function GetObject(Of T As New)(id As String) As T
    Dim xml = GetStringValue(id)
    If String.IsNullOrWhiteSpace(xml) Then Return New T
    Return ContractSerializer.FromXML(Of T)(xml)
  End Function

  ''' <summary>
  ''' Storing Nothing makes later reads fall back to the setting's default value.
  ''' </summary>
  Public Shared Sub SetObject(Of T)(id As String, obj As T)
    If obj Is Nothing Then
      SetStringValue(id, Nothing)
    Else
      SetStringValue(id, ContractSerializer.ToXML(Of T)(obj, False))
    End If
  End Sub

  ''' <summary>
  ''' A cache hit skips loading the entity. On a miss, StringValue runs GetValue, which puts the
  ''' decoded value into the cache. GetValue takes the lock again on the same thread, which SyncLock
  ''' allows.
  ''' </summary>
  Public Shared Function GetStringValue(id As String) As String
    Dim val As String = Nothing
    SyncLock ValueCache
      If ValueCache.TryGetValue(id, val) = False Then
        val = Load(id).StringValue
      End If
    End SyncLock
    Return val
  End Function

  ''' <summary>
  ''' Throws for an unknown id. The setter evicts the cached entry, so the next read reloads the
  ''' value.
  ''' </summary>
  Public Shared Sub SetStringValue(id As String, value As String)
    Load(id, False).StringValue = value
  End Sub

  ' Convenience Functions

  Public Shared Function GetAuthMode() As AuthenticationMode
    Return GetEnumValue(Of AuthenticationMode)("security.authentication.mode", AuthenticationMode.Default)
  End Function

  Public Shared Function GetSharedFolder() As String
    Return GetWorkDirectory("Shared")
  End Function

  ''' <summary>
  ''' Blank folder names are skipped. For example, with work directory /srv/app, the arguments
  ''' ("Shared", "", "in") give /srv/app/Shared/in. Nothing is returned when no work directory is
  ''' set.
  ''' </summary>
  Public Shared Function GetWorkDirectory(ParamArray folders() As String) As String
    Dim workdir = GetStringValue("sys.application.work.directory")
    If String.IsNullOrWhiteSpace(workdir) Then Return Nothing
    If folders IsNot Nothing AndAlso folders.Length > 0 Then
      For Each folder In folders
        If String.IsNullOrWhiteSpace(folder) Then Continue For
        workdir = Path.Combine(workdir, folder)
      Next
    End If
    Return workdir
  End Function

  ' Encode/import/list settings

  Public Shared Sub EncodeValue(id As String)
    ' Runs the raw stored value through SetValue's encoding, turning a plain value into its Base64
    ' and/or encrypted form. Blank values are left alone. A value that is already encoded would be
    ' encoded a second time.
    Dim setting = Load(id)
    If String.IsNullOrWhiteSpace(setting.CurrentValue) Then Return
    setting.StringValue = setting.CurrentValue
  End Sub

  Public Shared Sub ImportValue(id As String, value As String)
    ' With encode False, the value is taken as already being in stored form. It is still cleared
    ' when blank or equal to DefaultValue.
    Dim setting = Load(id)
    setting.SetValue(value, False)
  End Sub

  Public Shared Function List() As IEnumerable(Of SystemSetting)
    Return GetQuery("SystemSetting.List").List(Of SystemSetting)()
  End Function

  Public Shared Function ListExported() As IEnumerable(Of SystemSetting)
    Return List().Where(Function(ss) ss.IsExported)
  End Function

  Public Shared Function ListMarkup() As IEnumerable(Of SystemSetting)
    Return List().Where(Function(ss) ss.IsMarkup)
  End Function

  Public Shared Function ListXML() As IEnumerable(Of SystemSetting)
    Return List().Where(Function(ss) ss.IsXML)
  End Function

  ' Get/Set by entity

  Private Function GetValue() As String
    ' Decryption comes before Base64 decoding because SetValue encodes in the opposite order.
    SyncLock ValueCache
    Dim val = If(CurrentValue, DefaultValue)
    If val IsNot Nothing Then
      If IsEncrypted Then
        val = Crypto.Decrypt(val)
      End If
      If IsMarkup Then
        val = Encoding.UTF8.GetString(Convert.FromBase64String(val))
      End If
    End If
      ValueCache(Id) = val
    Return val
    End SyncLock
  End Function

  ''' <summary>
  ''' Markup is Base64-encoded before encryption. Blank input clears CurrentValue, and so does a
  ''' value whose encoded form equals DefaultValue, so only values that differ from the default are
  ''' stored. For example, setting "15" when the default is "15" leaves CurrentValue as Nothing.
  ''' </summary>
  Private Sub SetValue(val As String, Optional encode As Boolean = True)
    SyncLock ValueCache
      ' The cache is invalidated, and the new value set, under the lock that a read holds while it caches.
      ValueCache.Remove(Id)

    If String.IsNullOrWhiteSpace(val) Then
      CurrentValue = Nothing
      Exit Sub
    End If

    If encode Then
      If IsMarkup Then val = Convert.ToBase64String(Encoding.UTF8.GetBytes(val))
      If IsEncrypted Then val = Crypto.Encrypt(val)
    End If

    If String.Equals(val, DefaultValue) Then
      CurrentValue = Nothing
      Exit Sub
    End If

    CurrentValue = val
    End SyncLock
  End Sub

End Class
End Namespace
