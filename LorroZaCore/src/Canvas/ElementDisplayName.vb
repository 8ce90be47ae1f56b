Imports System.Reflection

Namespace Canvas

    Partial Public MustInherit Class Element

        ''' <summary>
        ''' The name of the element's kind as users see it: from the resources that its class's
        ''' ElementName attribute names, else the class name.
        ''' </summary>
        Public Function GetDisplayName() As String
            Return GetDisplayName(Me.GetType())
        End Function

        ''' <summary>
        ''' The display name of the registered element class with the given name; other names are
        ''' returned as they are.
        ''' </summary>
        Public Shared Function GetDisplayName(typeName As String) As String
            Dim t As Type = KnownTypes.FirstOrDefault(Function(k) String.Equals(k.Name, typeName, StringComparison.OrdinalIgnoreCase) OrElse String.Equals(k.FullName, typeName, StringComparison.OrdinalIgnoreCase))
            Return If(t Is Nothing, typeName, GetDisplayName(t))
        End Function

        Private Shared Function GetDisplayName(t As Type) As String
            Dim attr As ElementNameAttribute = t.GetCustomAttribute(Of ElementNameAttribute)()
            Return If(attr?.GetName(t), t.Name)
        End Function

    End Class

End Namespace
