Namespace Explorer
''' <summary>
''' Represents a Form that contains a View that can optionally use
''' the built-in version. This is an abstract class.
''' </summary>
Public MustInherit Class ViewFormBuiltInOptional : Inherits ViewForm

    ''' <summary>
    ''' Gets the custom identifier of the built-in view.
    ''' </summary>
    Public Overridable ReadOnly Property BuiltInViewID As String
        Get
            ' The same ID the ViewForm constructor gave to the view it created.
            Return Me.FormType.ViewCustomID
        End Get
    End Property

    ''' <summary>
    ''' Gets or sets a value indicating whether to use the built-in view
    ''' instead of the unique one specified in the view.
    ''' </summary>
    Public Overridable Property UseBuiltInView As Boolean
        Get
            ' A missing key reads as True. The constructor also stores True explicitly.
            Return Me.ExtProperties.BooleanValue(FormProperties.USE_BUILTIN_VIEW, True)
        End Get
        Set(value As Boolean)
            Me.ExtProperties.BooleanValue(FormProperties.USE_BUILTIN_VIEW) = value
        End Set
    End Property

    ' hide constructor
    Protected Sub New()
    End Sub

    ' hide constructor
    Protected Sub New(formType As FormType)
        MyBase.New(formType)
        Me.UseBuiltInView = True
    End Sub

End Class
End Namespace
