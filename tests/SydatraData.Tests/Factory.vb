Imports Sydatra.Core.Internals

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Builds SessionManager's one session factory, as the program's start does, for the tests that
''' bind sessions.
''' </summary>
Friend Module Factory

    Friend Sub Init()
        If SessionManager.GetFactory() Is Nothing Then
            AssemblyLoader.Init(AppDomain.CurrentDomain.BaseDirectory)
            SessionManager.InitFactory()
        End If
    End Sub

End Module
