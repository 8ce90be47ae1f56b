' Deletes a set of resources as a service task in two passes. ScanResources runs first inside one
' data session, recording the ID list that Resource.GetResourceIDs returns for each requested ID
' and adding that many progress steps. DeleteResources then walks those lists, loading and
' deleting each resource that still exists. Deletes are committed in batches, and progress and a
' final count are logged.
Imports Sydatra.Data
Imports Sydatra.Data.Entities
Imports Sydatra.Server.Services.Tasks
Imports Sydatra.Services.Tasks
Imports LorroZa.Core.Resources
Imports LorroZa.Services.Resources

Namespace Services.Resources
    Friend NotInheritable Class DeleteTask
        Inherits ResourceTask

#Region " Constructors "

        Private Sub New(ByVal req As DeleteRequest)
            ' Copying the IDs into a HashSet drops duplicate requested IDs, so no ID is scanned
            ' twice.
            ResourceIDs = New HashSet(Of Guid)(req.ResourceIDs)
        End Sub

#End Region

#Region " Execute Deletes "

        Private Const BATCH_SIZE As Integer = 25

        Private ReadOnly ResourceIDs As HashSet(Of Guid)
        Private ReadOnly ResourceMap As New Dictionary(Of Guid, IList(Of Guid))
        ''' <summary>
        ''' This is a running total of deletions across all lists, and it drives both batching and
        ''' the logged counts.
        ''' </summary>
        Private Count As Integer = 0

        Friend Shared Function Run(ByVal req As DeleteRequest) As TaskDTO
            Dim task As New DeleteTask(req)
            task.RunTask(AddressOf task.DeleteResources, Nothing)
            Return New TaskDTO(task.Id)
        End Function

        Private Sub DeleteResources(ByVal state As Object)
            If ResourceIDs Is Nothing OrElse ResourceIDs.Count = 0 Then
                AddWarn("Nothing to delete.")
                Return
            End If
            ScanResources()
            DeleteResources()
        End Sub

        Private Sub ScanResources()
            SetAction("Scanning resources ...")
            Using New DataSession
                For Each resID As Guid In ResourceIDs
                    Dim children As IList(Of Guid) = Resource.GetResourceIDs(resID)
                    AddSteps(children.Count)
                    ResourceMap(resID) = children
                Next
            End Using
        End Sub

        Private Sub DeleteResources()
            If ResourceIDs.Count > 2 Then AddInfo("Deleting Resources ...")
            Dim sw As Stopwatch = Stopwatch.StartNew
            For Each resID As Guid In ResourceIDs
                Dim resIDs As IList(Of Guid) = Nothing
                If ResourceMap.TryGetValue(resID, resIDs) Then DeleteResources(resIDs, sw)
            Next
            AddInfo("Deleted {0} resource{1}.", Count, If(Count = 1, String.Empty, "s"))
            AddInfo("Elapsed Time: {0}", sw.Elapsed.ToString("hh\:mm\:ss\.fff"))
        End Sub

        Private Sub DeleteResources(ByVal resIDs As IEnumerable(Of Guid), ByVal sw As Stopwatch)
            ' Each list runs in its own bound session and transaction. The Finally unbinds the
            ' session even when a delete throws, and in that case the transaction is not committed
            ' here.
            SessionManager.BindSession()
            Try
                CoreTransaction.Begin()
                For Each resID As Guid In resIDs
                    Dim res As Resource = Resource.Load(resID)
                    ' IDs that no longer load are skipped but still advance a step, which keeps
                    ' progress in line with the scanned count.
                    If res IsNot Nothing Then DeleteResource(res, sw)
                    NextStep(1)
                Next
                CoreTransaction.Commit()
            Finally
                SessionManager.UnbindSession()
            End Try
        End Sub

        Private Sub DeleteResource(ByVal res As Resource, ByVal sw As Stopwatch)
            SetAction("Deleting {0}", res.Name)
            res.Delete()
            Count += 1
            If sw.ElapsedMilliseconds >= LOG_ELAPSED_MS Then
                AddInfo("Deleted {0} resource{1} ...", Count, If(Count = 1, String.Empty, "s"))
                sw.Restart()
            End If
            ' Count is cumulative, so commits fall on the 25th, 50th, ... deletion overall rather
            ' than per list. With 60 deletions, batch commits happen at 25 and 50, and the rest
            ' commit at the end of their list.
            If Count Mod BATCH_SIZE = 0 Then
                CoreTransaction.Commit()
                SessionManager.RebindSession()
                CoreTransaction.Begin()
            End If
        End Sub

#End Region

    End Class
End Namespace
