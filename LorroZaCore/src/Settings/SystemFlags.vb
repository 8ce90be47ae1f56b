' Boolean system flags kept as named entries in string sets and saved together as one XML system
' setting. A flag is on exactly when its name is in the set, so each property reads with Contains
' and writes by adding or removing the name. A change persists only when Save is called.
Imports System.Runtime.Serialization

Namespace Settings
<DataContract(Namespace:="http://schemas.garvira.com/v5.2/Core")>
Public NotInheritable Class SystemFlags

  Private Const SETTING_ID As String = "sys.flags"

  <DataMember(Order:=1)>
  Private ReadOnly Deprecated As New FlagSet

  <DataMember(Order:=2)>
  Private ReadOnly Experimental As New FlagSet

  Public Property CustomForm As Boolean
    Get
      Return Deprecated.GetFlag("CustomForm")
    End Get
    Set(value As Boolean)
      Deprecated.SetFlag("CustomForm", value)
    End Set
  End Property

  Public Property HtmlTemplateForm As Boolean
    Get
      Return Deprecated.GetFlag("HtmlTemplateForm")
    End Get
    Set(value As Boolean)
      Deprecated.SetFlag("HtmlTemplateForm", value)
    End Set
  End Property

  Public Property ProcessKeyHiddenFolders As Boolean
    Get
      Return Deprecated.GetFlag("ProcessKeyHiddenFolders")
    End Get
    Set(value As Boolean)
      Deprecated.SetFlag("ProcessKeyHiddenFolders", value)
    End Set
  End Property

  Public Shared Function Load() As SystemFlags
    Return SystemSetting.GetObject(Of SystemFlags)(SETTING_ID)
  End Function

  Public Sub Save()
    SystemSetting.SetObject(Of SystemFlags)(SETTING_ID, Me)
  End Sub

  ''' <summary>
  ''' Adding a name that is already present, or removing one that is absent, leaves the set
  ''' unchanged, so setting a flag to its current value does nothing.
  ''' </summary>
  <CollectionDataContract(Namespace:="http://schemas.garvira.com/v5.2/Core", ItemName:="Flag")>
  Private NotInheritable Class FlagSet
    Inherits HashSet(Of String)

    Friend Function GetFlag(name As String) As Boolean
      Return Me.Contains(name)
    End Function

    Friend Sub SetFlag(name As String, value As Boolean)
      If value Then
        Add(name)
      Else
        Remove(name)
      End If
    End Sub

  End Class
End Class
End Namespace
