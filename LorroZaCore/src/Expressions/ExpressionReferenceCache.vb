' Keeps one shared cache of the decision and folder references that point at each named
' expression, built with a one-hour TimeSpan handed to the base CacheManager. Each entry is keyed
' by a kind prefix plus the expression's Id. The Get methods pass a loader that runs the matching
' NamedExpression query. The Clear methods take CacheLock, walk every key under one prefix, and
' drop each whole collection that holds at least one reference to the given decision, process,
' folder or entity type, so the next Get reloads it.
Imports Sydatra.Core.Internals
Imports LorroZa.Services.Explorer.Model
Imports LorroZa.Services.Processes


Namespace Expressions


  Public NotInheritable Class ExpressionReferenceCache
    Inherits CacheManager

    ''' <summary>
    ''' The two prefixes keep decision entries and folder entries apart, so each Clear method scans
    ''' only the kind its reference type belongs to.
    ''' </summary>
    Private Const PREFIX_FROM_DECISIONS As String = "FromDecisions"
    Private Const PREFIX_FROM_FOLDERS As String = "FromFolders"

    Private Shared _Instance As New ExpressionReferenceCache

    Public Shared ReadOnly Property Instance As ExpressionReferenceCache
      Get
        Return _Instance
      End Get
    End Property


    Private Sub New()

      ' Arguments are hours, minutes and seconds, so this is one hour.
      MyBase.New(New TimeSpan(1, 0, 0))

    End Sub


    Public Sub ClearReferencesFromDecision(decisionID As Integer)

      SyncLock CacheLock
        ' Building the key from the prefix alone, with no Id, gives the stem that GetKeys uses to
        ' list every decision entry rather than one expression's.
        For Each k In GetKeys(GetKey(PREFIX_FROM_DECISIONS))
          Dim v As DecisionReferenceCollection = GetObject(Of DecisionReferenceCollection)(k)
          ' A collection is removed as soon as any single reference in it matches, even if its
          ' other references are unrelated.
          If v.Any(Function(ref) ref.DecisionID = decisionID) Then
            RemoveObject(k)
          End If
        Next
      End SyncLock

    End Sub

    Public Sub ClearReferencesFromEntityType(entTypeID As Integer)

      SyncLock CacheLock
        ' Folder entries are scanned here because entity type ids are carried by folder
        ' references.
        For Each k In GetKeys(GetKey(PREFIX_FROM_FOLDERS))
          Dim v As FolderReferenceCollection = GetObject(Of FolderReferenceCollection)(k)
          ' Removal drops the whole cached collection, so the next GetReferencesFromFolder call
          ' rebuilds it from the database.
          If v.Any(Function(ref) ref.EntityTypeID = entTypeID) Then
            RemoveObject(k)
          End If
        Next
      End SyncLock

    End Sub

    Public Sub ClearReferencesFromFolder(folderID As Integer)

      SyncLock CacheLock
        For Each k In GetKeys(GetKey(PREFIX_FROM_FOLDERS))
          Dim v As FolderReferenceCollection = GetObject(Of FolderReferenceCollection)(k)
          If v.Any(Function(ref) ref.FolderID = folderID) Then
            RemoveObject(k)
          End If
        Next
      End SyncLock


    End Sub

    Public Sub ClearReferencesFromProcess(processID As Integer)

      SyncLock CacheLock
        ' Process ids live on decision references, so this scans the same decision entries as
        ' ClearReferencesFromDecision.
        For Each k In GetKeys(GetKey(PREFIX_FROM_DECISIONS))
          Dim v As DecisionReferenceCollection = GetObject(Of DecisionReferenceCollection)(k)
          If v.Any(Function(ref) ref.ProcessID = processID) Then
            RemoveObject(k)
          End If
        Next
      End SyncLock

    End Sub

    Public Function GetReferencesFromDecision(exp As NamedExpression) As DecisionReferenceCollection

      ' The prefix plus exp.Id forms the key, and its prefix part is what the Clear methods scan
      ' for.
      Dim k As String = GetKey(PREFIX_FROM_DECISIONS, exp.Id)
      Return GetObject(Of DecisionReferenceCollection)(k, Function() exp.GetReferencesFromDecisions())

    End Function

    Public Function GetReferencesFromFolder(exp As NamedExpression) As FolderReferenceCollection

      Dim k As String = GetKey(PREFIX_FROM_FOLDERS, exp.Id)
      Return GetObject(Of FolderReferenceCollection)(k, Function() exp.GetReferencesFromFolders())

    End Function


    ''' <summary>
    ''' Passes NamedExpression as the type argument, along with the prefix and optional Id, to the
    ''' base key builder.
    ''' </summary>
    Private Function GetKey(ParamArray args() As Object) As String

      Return MyBase.GetKey(Of NamedExpression)(args)

    End Function

  End Class


End Namespace
