Imports Owin
Imports Sydatra.Client.Environment

Namespace Web

    ''' <summary>
    ''' A piece of the OWIN start-up that a part adds: every concrete implementation in the
    ''' application's assemblies is configured after the application's own ApplicationStartup.
    ''' </summary>
    Public Interface IApplicationStartUp
        Sub Configure(app As IAppBuilder)
    End Interface

    ''' <summary>
    ''' Base of the application's OWIN start-up class: OWIN calls Configuration, which runs the
    ''' application's Configure, then the parts' IApplicationStartUp.
    ''' </summary>
    Public MustInherit Class ApplicationStartup

        Public MustOverride Sub Configure(app As IAppBuilder)

        Public Sub Configuration(app As IAppBuilder)
            Configure(app)
            For Each type In ClientEnvironment.Assemblies.GetTypes(Of IApplicationStartUp)()
                If type.IsClass AndAlso Not type.IsAbstract Then
                    DirectCast(Activator.CreateInstance(type), IApplicationStartUp).Configure(app)
                End If
            Next
        End Sub

    End Class

End Namespace
