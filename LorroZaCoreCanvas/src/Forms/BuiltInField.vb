' Base class for form fields that edit built-in values. It adds a read-only flag that is
' serialized, included in the hash and can be changed through dynamic properties. Without the
' EditFormData permission, the field is disabled on load and its save returns False.
Imports System.Runtime.Serialization
Imports Sydatra.Core.Extensions
Imports Sydatra.Core.Security

Namespace Forms

    ''' <summary>
    ''' A field that refers to a value that is maintained by another FORM.
    ''' </summary>
    <DataContract(Namespace:=CanvasElement.CanvasNS)>
    Public MustInherit Class BuiltInField : Inherits FormField

#Region " PROPERTIES "

        <DataMember(Order:=1)>
        Public Property IsReadOnly As Boolean

#End Region

#Region " LOADING "

        ''' <summary>
        ''' Disables the field after the base load when the context lacks the EditFormData
        ''' permission.
        ''' </summary>
        Public Overrides Sub LoadActual(ctx As ICanvasContext)
            MyBase.LoadActual(ctx)

            ' ensure current user has application permissions
            If Not ctx.HasPermissions(Services.Security.Permissions.Entity.EditFormData) Then IsDisabled = True
        End Sub

#End Region

#Region " SAVE METHODS "

        ''' <summary>
        ''' The base save must succeed first; a missing EditFormData permission then also returns
        ''' False.
        ''' </summary>
        Public Overrides Function SaveField(ctx As ICanvasContext) As Boolean
            If Not MyBase.SaveField(ctx) Then Return False

            ' ensure current user has application permissions
            If Not ctx.HasPermissions(Services.Security.Permissions.Entity.EditFormData) Then Return False

            Return True
        End Function

#End Region

#Region " RESPONSE "

        ''' <summary>
        ''' A read-only field fails validation even when the base check passes.
        ''' </summary>
        Public Overrides Function ValidateField() As Boolean
            If Not MyBase.ValidateField() Then Return False

            If IsReadOnly Then Return False

            Return True
        End Function

#End Region

#Region " HASHING "

        ''' <summary>
        ''' Including IsReadOnly means a dynamic change to the flag also changes the hash.
        ''' </summary>
        Protected Overrides Sub HashDynamicProperties(ihash As IncrementalHash)
            MyBase.HashDynamicProperties(ihash)
            ihash.Apply(IsReadOnly)
        End Sub

#End Region

#Region " DYNAMICS "

        ''' <summary>
        ''' Sets IsReadOnly only for a matching dynamic with a value that is not Nothing. The CType
        ''' conversion throws if that value cannot become a Boolean.
        ''' </summary>
        Protected Overrides Sub UpdateProperty(ByVal [dynamic] As DynamicProperty, ByVal cvar As CanvasVariable)
            MyBase.UpdateProperty([dynamic], cvar)

            'anything below here is from this class
            If [dynamic].Matches(NameOf(IsReadOnly)) AndAlso cvar.Value IsNot Nothing Then IsReadOnly = CType(cvar.Value, Boolean)
        End Sub

#End Region
    End Class
End Namespace
