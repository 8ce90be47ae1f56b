' Keeps one ExtensionSession per data session, holding ExtensionDAL instances until they are
' flushed together. GetCurrent maps the object returned by SessionManager.GetCurrentSession to an
' ExtensionSession and creates it on the first request. GetDAL hands out one cached ExtensionDAL
' per entity and row, and Flush flushes each of them and empties the cache. Unbind drops the
' mapping for a session object, after which GetCurrent builds a fresh ExtensionSession for it.
Imports Sydatra.Data

Namespace Extensions

    '-------------------------------------------------------------------------------
    Public NotInheritable Class ExtensionSession

        '-------------------------------------------------------------------------------
        Private ReadOnly DALs As New Dictionary(Of String, ExtensionDAL)()

        '-------------------------------------------------------------------------------
        Private Shared ReadOnly Sessions As New Dictionary(Of Object, ExtensionSession)()

        '-------------------------------------------------------------------------------
        Friend Sub New()
            '-------------------------------------------------------------------------------
        End Sub

        '-------------------------------------------------------------------------------
        Public Sub Flush()
            '-------------------------------------------------------------------------------
            ' Run Flush for all available DALs.
            For Each dal In Me.DALs.Values
                dal.Flush()
            Next
            ' Clearing after the flush makes the next GetDAL create a new ExtensionDAL instead of
            ' reusing one already written.
            Me.DALs.Clear()
        End Sub
        Public Shared Function GetCurrent() As ExtensionSession
            '-------------------------------------------------------------------------------
            Dim session As ExtensionSession = Nothing
            ' Retrieve or setup session.
            SyncLock ExtensionSession.Sessions
                ' The dictionary itself is the lock, so concurrent callers on the same session
                ' object share one ExtensionSession.
                Dim ses As Object = SessionManager.GetCurrentSession()
                If Not ExtensionSession.Sessions.TryGetValue(ses, session) Then
                    session = New ExtensionSession()
                    ExtensionSession.Sessions(ses) = session
                End If
            End SyncLock
            Return session
        End Function
        Public Function GetDAL(entID As Integer, Optional rowID As Integer = Nothing) As ExtensionDAL
            '-------------------------------------------------------------------------------
            Dim dal As ExtensionDAL = Nothing
            ' A zero rowID, the default, gives keys such as 42/0, so repeated calls for the same
            ' entity and row return the same instance.
            Dim key As String = String.Format("{0}/{1}", entID, rowID)
            If Not Me.DALs.TryGetValue(key, dal) Then
                dal = New ExtensionDAL(entID, rowID)
                Me.DALs(key) = dal
            End If
            Return dal
        End Function
        '-------------------------------------------------------------------------------
        Public Shared Sub Unbind(key As Object)
            '-------------------------------------------------------------------------------
            If key IsNot Nothing Then
                ' Remove session for key.
                SyncLock ExtensionSession.Sessions
                    ' Without this, the dictionary would keep every session object and its
                    ' ExtensionSession referenced.
                    ExtensionSession.Sessions.Remove(key)
                End SyncLock
            End If
        End Sub
    End Class

End Namespace
