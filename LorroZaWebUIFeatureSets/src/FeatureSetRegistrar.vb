''' <summary>
''' Provides an abstract class for registering a FeatureSetDefinition;  
''' it is a one-stop shop for registration 
''' of Features and their host features set. 
''' Multiple classes should be used for registration when necessary.
''' </summary>
Public MustInherit Class FeatureSetRegistrar
    Implements IFeatureSetRegistrar

    Public ReadOnly Property Configuration As Configuration Implements IFeatureSetRegistrar.Configuration
        Get
            Return Configuration.Current
        End Get
    End Property

    ''' <summary>
    ''' The base does nothing; concrete registrars override it to add their definitions.
    ''' </summary>
    Public Overridable Sub Register() Implements IFeatureSetRegistrar.Register
        ' Purposely left blank for abstract class construction; 
        ' Customized registration will be inherited and 
        ' overridden in concrete classes
    End Sub

    ''' <summary>
    ''' Scans the client's Assembly common for a concrete implementation of 
    ''' IFeatureSetRegistrar; if one is found register, it is executed.
    ''' </summary>
    Shared Sub RegisterAll()
        Dim tRegistrars As IList(Of Type) _
            = Sydatra.Client.Environment.ClientEnvironment.Assemblies.GetTypes(Of IFeatureSetRegistrar)()
        Dim rInstance As IFeatureSetRegistrar = Nothing

        For Each tRegistrar In tRegistrars
            ' Interfaces and abstract types, including this base class, are skipped; only
            ' concrete types are instantiated.
            If Not tRegistrar.IsInterface AndAlso Not tRegistrar.IsAbstract Then
                ' Each concrete registrar needs a public parameterless constructor; an
                ' exception here or in Register stops all later registrations.
                rInstance = CType(Activator.CreateInstance(tRegistrar), IFeatureSetRegistrar)
                If rInstance IsNot Nothing Then rInstance.Register()
            End If
        Next
    End Sub

End Class
