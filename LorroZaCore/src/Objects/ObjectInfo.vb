' Tracks a database object by name, type and current version, together with a history of install,
' rename and upgrade events. Each Add...Entry method updates the version where needed and stamps
' the inherited audit fields. It then appends a HistoryEntry that copies that version, date and
' user. The history is a HistoryCollection serialized to data-contract XML and stored as UTF-8
' bytes in History, so every append decodes, adds to and re-encodes the whole list. Shared
' functions load one record by name through a named query, or load all records into an
' ObjectInfoMap keyed by name.
Imports System.Runtime.Serialization
Imports Sydatra.Data
Imports Sydatra.Data.Entities
Imports Sydatra.Core
Imports Sydatra.Core.Internals
Imports NHibernate

Namespace Objects

    '----------------------------------------------------------------------------
    ' * ObjectInfo
    '----------------------------------------------------------------------------

    ''' <summary>
    ''' Capture basic information about a database object.
    ''' </summary>
    Public Class ObjectInfo

        Inherits AuditInfoBase(Of ObjectInfo, Guid)

        '.. Public properties

        Public Overridable Property Type As String

        Public Overridable Property Name As String

        Public Overridable Property Version As Integer

        '.. Internal properties

        Protected Overridable Property History As Byte()

        '.. Constructor

        Protected Sub New() '<- must be protected for NHibernate to deserialize correctly
            ' do nothing
        End Sub

        Public Sub New(type As String, name As String)
            Me.Type = type
            Me.Name = name
        End Sub

        '.. Public Methods

        Public Overridable Sub AddInstallEntry(ver As Integer)
            Me.Version = ver
            ' SetCreated must run first, because the entry reads CreatedDate.Value, which throws
            ' on a Nullable that has no value.
            Me.SetCreated()
            Dim entry As New HistoryEntry With {
                .Type = "install",
                .Version = Me.Version,
                .Date = Me.CreatedDate.Value,
                .User = Me.CreatedBy}
            Me.AddEntry(entry)
        End Sub

        Public Overridable Sub AddRenameEntry()
            ' Version is left unchanged, so a rename is recorded at the object's current version,
            ' and Name itself is not changed here.
            Me.SetChanged()
            Dim entry As New HistoryEntry With {
                .Type = "rename",
                .Version = Me.Version,
                .Date = Me.ChangedDate.Value,
                .User = Me.ChangedBy}
            Me.AddEntry(entry)
        End Sub

        Public Overridable Sub AddUpgradeEntry(ver As Integer)
            Me.Version = ver
            ' As with install, SetChanged comes before the entry so that ChangedDate.Value is
            ' filled. The entry records the new version, for example 3 after AddUpgradeEntry(3).
            Me.SetChanged()
            Dim entry As New HistoryEntry With {
                .Type = "upgrade",
                .Version = Me.Version,
                .Date = Me.ChangedDate.Value,
                .User = Me.ChangedBy}
            Me.AddEntry(entry)
        End Sub

        '.. Public functions

        Public Shared Function Load(name As String) As ObjectInfo
            Return GetQuery("ObjectInfo.Load").SetString("name", name).Result(Of ObjectInfo)()
        End Function

        Public Shared Function LoadInfoMap() As ObjectInfoMap
            Dim map As New ObjectInfoMap()
            Dim query As IQuery = CurrentSession.CreateQuery($"from {NameOf(ObjectInfo)}")
            Using New CoreTransaction()
                For Each item As ObjectInfo In query.List(Of ObjectInfo)()
                    ' Assigning through the indexer lets a later record with the same Name replace
                    ' an earlier one instead of throwing, as Add would.
                    map(item.Name) = item
                Next
            End Using
            Return map
        End Function

        '.. Private Methods

        Private Sub AddEntry(entry As HistoryEntry)
            Dim col As HistoryCollection
            col = Me.GetHistory()
            col.Add(entry)
            Me.SetHistory(col)
        End Sub

        Private Function GetHistory() As ObjectInfo.HistoryCollection
            ' A record with no History yet starts from an empty collection, so the first entry
            ' needs no prior data.
            Return If(Me.History Is Nothing, New HistoryCollection(), FromXML(TextEncoding.UTF8.GetString(Me.History)))
        End Function

        Private Sub SetHistory(history As HistoryCollection)
            If history Is Nothing Then
                Me.History = Nothing
            Else
                ' Encodes the XML as UTF-8 to match the decoding in GetHistory.
                Me.History = TextEncoding.UTF8.GetBytes(ToXML(history))
            End If
        End Sub

        Private Shared Function FromXML(xml As String) As ObjectInfo.HistoryCollection
            Return If(String.IsNullOrWhiteSpace(xml), Nothing, ContractSerializer.FromXML(Of HistoryCollection)(xml))
        End Function

        Private Shared Function ToXML(obj As HistoryCollection) As String
            Return If(obj Is Nothing, Nothing, ContractSerializer.ToXML(obj, False))
        End Function

        '.. Nested Types

        <DataContract([Namespace]:=HistoryEntry.[Namespace])>
        Public NotInheritable Class HistoryEntry

            ''' <summary>
            ''' Shared by the entry and collection contracts. The serializer matches stored XML by
            ''' this namespace, so changing it would stop existing History bytes from reading back.
            ''' </summary>
            Friend Const [Namespace] As String = "http://schemas.datacontract.org/2004/07/LorroZa.Tools.PDDBX"

            '.. Constructor

            Public Sub New()
                ' Do nothing
            End Sub

            <DataMember(Order:=1)>
            Public Property Type As String

            <DataMember(Order:=2)>
            Public Property Version As Integer

            <DataMember(Order:=3)>
            Public Property [Date] As Date

            <DataMember(Order:=4)>
            Public Property User As String

        End Class

        ''' <summary>
        ''' Serializes as a History root holding one Entry element per item, in the same namespace
        ''' as HistoryEntry.
        ''' </summary>
        <CollectionDataContract([Namespace]:=HistoryEntry.[Namespace], Name:="History", ItemName:="Entry")>
        Public NotInheritable Class HistoryCollection
            Inherits List(Of HistoryEntry)

            Public Sub New()
                ' Do nothing
            End Sub

        End Class

    End Class

    '----------------------------------------------------------------------------
    ' * ObjectInfoMap
    '----------------------------------------------------------------------------

    ''' <summary>
    ''' Provides a logical map of database objects.
    ''' </summary>
    Public NotInheritable Class ObjectInfoMap
        Inherits Dictionary(Of String, ObjectInfo)

        Public Sub New()
            ' Do nothing
        End Sub
    End Class

End Namespace
