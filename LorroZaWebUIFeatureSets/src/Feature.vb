''' <summary>
''' Generic base feature that hands its TargetContext to the base Feature and exposes the context
''' arbiter's current and pristine targets, converted to T on each read.
''' </summary>
Public MustInherit Class Feature(Of T)
    Inherits Feature
#Region "Ctor"
    Public Sub New(parent As TargetContext)
        MyBase.New(parent)
    End Sub
#End Region

#Region "Properties"
    Private _target As T
    Protected ReadOnly Property Target As T
        Get
            Return Context.Arbiter.Target
        End Get
    End Property
    Protected ReadOnly Property PristineTarget As T
        Get
            Return Context.Arbiter.PristineTarget
        End Get
    End Property
#End Region
End Class
