Imports System.Reflection
Imports System.Resources

Namespace Canvas

    ''' <summary>
    ''' Names the resource class whose strings give the display names of elements, by the name
    ''' of the element's class.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Class, Inherited:=False)>
    Public NotInheritable Class ElementNameAttribute
        Inherits Attribute

        Public ReadOnly Property ResourceType As Type

        Public Sub New(resourceType As Type)
            Me.ResourceType = resourceType
        End Sub

        ''' <summary>
        ''' The display name of the element class, Nothing where the resources hold none.
        ''' </summary>
        Friend Function GetName(elementType As Type) As String
            Dim prop As PropertyInfo = Me.ResourceType.GetProperty("ResourceManager", BindingFlags.Static Or BindingFlags.Public Or BindingFlags.NonPublic)
            Dim rm As ResourceManager = TryCast(prop?.GetValue(Nothing), ResourceManager)
            Return rm?.GetString(elementType.Name)
        End Function

    End Class

End Namespace
