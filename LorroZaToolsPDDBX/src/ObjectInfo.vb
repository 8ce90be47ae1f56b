Imports System.Runtime.Serialization
Imports System.Text
Imports System.Xml
Imports Sydatra.Core
Imports Sydatra.Core.Internals

Public Class ObjectInfo
    Inherits AuditInfoBase(Of ObjectInfo, System.Guid)

#Region "Runtime Properties"

    ''' <summary>
    ''' Object type.
    ''' </summary>
    Public Overridable Property Type As String

    ''' <summary>
    ''' Object name.
    ''' </summary>
    Public Overridable Property Name As String

    ''' <summary>
    ''' Most recently installed/upgraded object version.
    ''' </summary>
    Public Overridable Property Version As Integer

#End Region

#Region "Persistent Properties"

    ''' <summary>
    ''' Serialized <see cref="HistoryCollection">HistoryCollection</see>.
    ''' </summary>
    Protected Overridable Property History As Byte()

    ''' <summary>
    ''' UTF8 encoding used for object history.
    ''' </summary>
    Private Shared ReadOnly UTF8 As UTF8Encoding = New UTF8Encoding(False, True)

#End Region

#Region "Constructors"

    ''' <summary>
    ''' For persistence/serialization.
    ''' </summary>
    Protected Sub New()
    End Sub

    ''' <summary>
    ''' Instantiate with given object descriptor.
    ''' </summary>
    Friend Sub New(type As String, name As String)
        Me.Type = type
        Me.Name = name
    End Sub

#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Set the object version and add an install <see cref="HistoryEntry">HistoryEntry</see>.
    ''' </summary>
    Public Overridable Sub AddInstallEntry(ver As System.Int32)
        ' Version is set first so that the install entry records the new version.
        Version = ver
        ' CreatedDate.Value is read just below, so it must hold a value after this call.
        SetCreated()

        Dim entry As New HistoryEntry() With {
            .Type = "install",
            .Version = Version,
            .Date = CreatedDate.Value,
            .User = CreatedBy
        }
        AddEntry(entry)
    End Sub

    ''' <summary>
    ''' Add a rename <see cref="HistoryEntry">HistoryEntry</see>.
    ''' </summary>
    Public Overridable Sub AddRenameEntry()
        ' A rename leaves Version unchanged, so its entry repeats the current version.
        SetChanged()

        Dim entry As New HistoryEntry() With {
            .Type = "rename",
            .Version = Version,
            .Date = ChangedDate.Value,
            .User = ChangedBy
        }
        AddEntry(entry)
    End Sub

    ''' <summary>
    ''' Set the object version and add an upgrade <see cref="HistoryEntry">HistoryEntry</see>.
    ''' </summary>
    Public Overridable Sub AddUpgradeEntry(ver As System.Int32)
        ' Version is set before the entry is built so the upgrade entry records the new
        ' version.
        Version = ver
        SetChanged()

        Dim entry As New HistoryEntry() With {
            .Type = "upgrade",
            .Version = Version,
            .Date = ChangedDate.Value,
            .User = ChangedBy
        }
        AddEntry(entry)
    End Sub

#End Region

#Region "Static Query Methods"

    ''' <returns>
    ''' The <see cref="ObjectInfo">ObjectInfo</see> with the specified object name.
    ''' </returns>
    Public Shared Function Load(name As String) As ObjectInfo
        Dim q = CurrentSession.GetQuery("ObjectInfo.Load")
        q.SetString("name", name)

        ' Returns Nothing when no row matches and throws when more than one does.
        Return q.UniqueResult(Of ObjectInfo)()
    End Function

    ''' <returns>
    ''' A map of <see cref="ObjectInfo">ObjectInfo</see> instances, keyed by
    ''' object name.
    ''' </returns>
    Public Shared Function LoadInfoMap() As Dictionary(Of String, ObjectInfo)
        Dim map As New Dictionary(Of String, ObjectInfo)()

        Dim query = CurrentSession.CreateQuery(String.Format("from {0}", NameOf(ObjectInfo)))
        Using transaction = New CoreTransaction()
            For Each info In query.List(Of ObjectInfo)()
                ' Names are the keys; if two rows share a name, the one listed last wins.
                map(info.Name) = info
            Next
        End Using

        Return map
    End Function

#End Region

#Region "Helper Methods"

    ''' <summary>
    ''' Each call deserializes the whole history, appends one entry and serializes it again, so
    ''' stored entries stay in the order they were added.
    ''' </summary>
    Private Sub AddEntry(entry As HistoryEntry)
        Dim entries = GetHistory()
        entries.Add(entry)
        SetHistory(entries)
    End Sub

    ''' <returns>
    ''' The instance's object history.
    ''' </returns>
    Private Function GetHistory() As HistoryCollection
        ' A missing history starts as an empty collection. The bytes are decoded with a strict
        ' UTF-8 encoding, so invalid bytes throw instead of being replaced, and
        ' whitespace-only text yields Nothing from ToObject.
        Return If(History Is Nothing, New HistoryCollection(), ToObject(UTF8.GetString(History)))
    End Function

    ''' <summary>
    ''' Sets the history to the given collection.
    ''' </summary>
    ''' <param name="entries">
    ''' A <see cref="HistoryCollection">HistoryCollection</see> instance
    ''' or <c>Nothing</c>.
    ''' </param>
    Private Sub SetHistory(entries As HistoryCollection)
        ' Nothing clears the stored history rather than storing empty XML.
        If entries Is Nothing Then
            History = Nothing
            Return
        End If

        ' The stored bytes carry no byte order mark, because the shared encoding is created
        ' without one.
        History = UTF8.GetBytes(ToXML(entries))
    End Sub

    ''' <returns>
    ''' The <see cref="HistoryCollection">HistoryCollection</see> represented by the
    ''' specified xml.
    ''' </returns>
    Private Shared Function ToObject(xml As String) As HistoryCollection
        If String.IsNullOrWhiteSpace(xml) Then Return Nothing

        Return ContractSerializer.ToObject(Of HistoryCollection)(xml)
    End Function

    ''' <returns>
    ''' The xml for the specified <see cref="HistoryCollection">HistoryCollection</see>.
    ''' </returns>
    Private Shared Function ToXML(obj As HistoryCollection) As String
        If obj Is Nothing Then Return Nothing

        Return ContractSerializer.ToXML(obj, False)
    End Function

#End Region

#Region "HistoryEntry"

    ''' <summary>
    ''' The Order values fix the element order in the stored XML. Renaming or reordering these
    ''' members changes the format that existing History bytes were written in.
    ''' </summary>
    <DataContract()>
    Public NotInheritable Class HistoryEntry

        ''' <summary>
        ''' The operation type (install, upgrade, etc.).
        ''' </summary>
        <DataMember(Order:=1)>
        Public Property Type As String

        ''' <summary>
        ''' The version associated with the operation.
        ''' </summary>
        <DataMember(Order:=2)>
        Public Property Version As Integer

        ''' <summary>
        ''' The date of the operation.
        ''' </summary>
        <DataMember(Order:=3)>
        Public Property [Date] As DateTime

        ''' <summary>
        ''' The identifier of the user who performed the operation.
        ''' </summary>
        <DataMember(Order:=4)>
        Public Property User As String

    End Class

    ''' <summary>
    ''' The root and item element names of stored history are History and Entry. Changing them
    ''' changes how existing rows are read.
    ''' </summary>
    <CollectionDataContract(Name:="History", ItemName:="Entry")>
    Public NotInheritable Class HistoryCollection
        Inherits List(Of HistoryEntry)

        Public Sub New()
        End Sub

    End Class

#End Region

End Class
