' Keeps named application settings as entities loaded through CurrentSession, with each value held
' in an encoded stored form and exposed through typed getters and setters. Every typed accessor
' goes through GetStringValue or SetStringValue, which reach the instance's StringValue and so
' GetValue or SetValue. A shared dictionary caches decoded values by id under one lock. Reads fill
' the cache, and writes drop the entry so that the next read reloads and decodes the value again.
Imports System.Text
Imports Sydatra.Core
Imports Sydatra.Core.Internals
Imports Sydatra.Core.Security

Public Class AppSetting
  Inherits AuditInfoBase(Of AppSetting, String)

  '***********************************************************************************************************************
  ' Logic
  '***********************************************************************************************************************

  Private Const SID1 As String = "5B4EF448-5602-45B1-9873-FF4CECB50167"
  Private Const SID2 As String = "2D1211E9-B4A3-45F9-A573-50B96D59340E"

  Private _category As String
  Private _name As String
  Private _desc As String
  Private _displayValue As String
  Private _isCached As Boolean
  Private _isEncrypted As Boolean
  Private _isRestricted As Boolean
  Private _uiSettings As String

  ''' <summary>
  ''' Stored form of the value: base64 when IsMarkup, then encrypted when IsEncrypted. Nothing means
  ''' DefaultValue, held in the same form, applies.
  ''' </summary>
  Protected Overridable Property CurrentValue As String
  Protected Overridable Property DefaultValue As String
  Protected Overridable Property IsExported As Boolean
  Protected Overridable Property IsHidden As Boolean
  Protected Overridable Property IsMarkup As Boolean
  Protected Overridable Property IsXML As Boolean

  ''' <summary>
  ''' Decoded values keyed by setting id and shared by all instances; the dictionary itself is the
  ''' lock for every read and write of it.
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
  ''' Falls back to Id only when Name is Nothing; an empty Name is returned as is.
  ''' </summary>
  Public Overridable ReadOnly Property Label As String
    Get
      Return If(Name, Id)
    End Get
  End Property

  Protected Sub New()
  End Sub

  Public Shared Sub Init()
    Dim value1 As String = GetStringValue(SID1)
    Dim value2 As String = GetStringValue(SID2)
    Dim setter As Action(Of String, String) = Sub(val1, val2)
                                                SetStringValue(SID1, val1)
                                                SetStringValue(SID2, val2)
                                              End Sub
    Crypto.Init(value1, value2, setter)
    If String.IsNullOrWhiteSpace(Application.ID) Then Application.ID = Guid.NewGuid.ToString
  End Sub


  Public Shared Function Load(id As String, Optional safe As Boolean = False) As AppSetting
    Dim setting As AppSetting = CurrentSession.Load(Of AppSetting)(id)
    ' With safe left False a missing id throws; with safe True the caller gets Nothing and must
    ' check for it. The shared getters and setters below all use the throwing form.
    If (safe = False AndAlso setting Is Nothing) Then Throw New ArgumentException($"AppSetting '{id}' not found!", NameOf(id))
    Return setting

  End Function


#Region " Value Handlers "

  Public Shared Function GetBooleanValue(id As String) As Boolean
    Return CType(GetStringValue(id), Boolean)
  End Function

  Public Shared Sub SetBooleanValue(id As String, value As Boolean)
    SetStringValue(id, value)
  End Sub


  Public Shared Function GetIntegerValue(id As String) As Integer
    Return CType(GetStringValue(id), Integer)
  End Function

  Public Shared Sub SetIntegerValue(id As String, value As Integer)
    SetStringValue(id, value)
  End Sub


  Public Shared Function GetEnumValue(Of T As Structure)(id As String, def As T) As T
    Dim value As String = AppSetting.GetStringValue(id)

    If String.IsNullOrWhiteSpace(value) Then
      Return def
    Else
      Dim result As T = def
      ' Blank text or text that doesn't parse gives def. Parsing ignores case, so stored
      ' "entityonly" reads as FileExplorerMode.EntityOnly (1), and numeric text such as "2" also
      ' parses.
      If Not [Enum].TryParse(value, True, result) Then result = def
      Return result
    End If

  End Function

  Public Shared Sub SetEnumValue(Of T As Structure)(id As String, value As T)

    SetStringValue(id, value.ToString)

  End Sub


  Public Shared Function GetStringValue(id As String) As String
    Dim value As String = Nothing

    SyncLock ValueCache
      ' On a miss, GetValue re-enters this same lock, which SyncLock allows on one thread, and
      ' stores the decoded value, so the next call is a hit.
      If Not ValueCache.TryGetValue(id, value) Then
        value = Load(id).StringValue
      End If
    End SyncLock

    Return value
  End Function

  Public Shared Sub SetStringValue(id As String, value As String)
    ' Loads the setting each time; SetValue puts the new value on CurrentValue and drops the
    ' cached entry.
    Load(id).StringValue = value
  End Sub
  Public Overridable Property StringValue As String
    Get
      Return GetValue()
    End Get
    Set(value As String)
      SetValue(value)
    End Set
  End Property

#End Region

#Region " Value Manipulation ( DB to UI )"

  Public Shared Sub EncodeValue(id As String)
    Dim setting As AppSetting = Load(id)
    ' Settings with no current value are left alone. Otherwise the stored text is treated as plain
    ' and encoded by SetValue, as for a value brought in unencoded by ImportValue.
    If String.IsNullOrWhiteSpace(setting.CurrentValue) Then Return

    setting.StringValue = setting.CurrentValue 'Forces the use of the setter 
  End Sub


  Public Shared Sub ImportValue(id As String, value As String)
    Dim setting As AppSetting = Load(id)
    ' With encode False the text is stored as given, so it must already be in stored form; blank
    ' text, or text equal to DefaultValue, still clears CurrentValue.
    setting.SetValue(value, False)
  End Sub

#End Region

#Region " Data Handler "

  Private Function GetValue() As String
    SyncLock ValueCache
    Dim val As String = If(CurrentValue, DefaultValue)
    If val IsNot Nothing Then
      ' Decoding reverses SetValue's order: decrypt first, then base64-decode when IsMarkup.
      If IsEncrypted Then val = Crypto.Decrypt(val)
      If IsMarkup Then val = Encoding.UTF8.GetString(Convert.FromBase64String(val))
    End If

      ' Cached even when Nothing, so a setting with neither value is not reloaded until the next
      ' write.
      ValueCache(Id) = val

    Return val
    End SyncLock
  End Function

  Private Sub SetValue(val As String, Optional encode As Boolean = True)
    SyncLock ValueCache
      ' Dropped, and the new value set, under the lock that a read holds while it caches.
      ValueCache.Remove(Id)

    ' Blank or whitespace-only text clears CurrentValue, so reads fall back to DefaultValue.
    If String.IsNullOrWhiteSpace(val) Then
      CurrentValue = Nothing
      Return
    End If

    If encode Then
      If IsMarkup Then val = Convert.ToBase64String(Encoding.UTF8.GetBytes(val))
      If IsEncrypted Then val = Crypto.Encrypt(val)
    End If

    ' Compared after encoding because DefaultValue is held in stored form. For example, with
    ' DefaultValue 30 on a plain setting, setting 30 leaves CurrentValue Nothing and reads still
    ' return 30.
    If val.Equals(DefaultValue) Then 'We only want to save what is different from DefaultValue
      CurrentValue = Nothing
      Return
    End If

    CurrentValue = val
    End SyncLock
  End Sub

#End Region

End Class
