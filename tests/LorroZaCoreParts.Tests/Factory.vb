Imports Sydatra.Core.Internals
Imports Sydatra.Data

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Builds SessionManager's one session factory, as the program's start does, for the tests whose
''' code asks for the current session.
''' </summary>
Friend Module Factory

    Friend Sub Init()
        If SessionManager.GetFactory() Is Nothing Then
            AssemblyLoader.Init(AppDomain.CurrentDomain.BaseDirectory)
            SessionManager.InitFactory()
        End If
    End Sub

End Module
