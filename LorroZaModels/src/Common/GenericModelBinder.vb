' Lets a posted form choose which subclass of T is created. Before creating a model of exactly
' type T, the binder reads a companion value whose key is the model prefix plus "Binding" and
' resolves it as a type name. If that type is T or derives from it, the binder creates it and
' swaps in its metadata, so the base binder fills the subclass's properties. CreateModel stores
' the context first, because Binding and BindingType read through it.
Imports System.Web.Mvc
Imports System.Text
Imports System.Web

Namespace Common
    Public Class GenericModelBinder(Of T)
        Inherits DefaultModelBinder


#Region "Properties"

        'this is used to check the derived type.  We can't use the generic type
        'because that will cause an endless loop in the model binder.
        Private Property BindingContext As ModelBindingContext

#Region "Hidden Fields"

        Private ReadOnly Property Binding As String
            Get
                Return Me.BindingContext.ValueProvider.GetValue(GetBindingName)?.AttemptedValue
            End Get
        End Property

        Private ReadOnly Property BindingType As Type
            Get
                If Me.Binding Is Nothing Then Return Nothing
                ' The lookup ignores case and returns Nothing for an unknown name instead of
                ' throwing. A type not assignable to T is discarded the same way, so creation
                ' falls back to modelType.
                Dim derivedType As Type = Type.GetType(Me.Binding, False, True)
                If derivedType Is Nothing OrElse Not GetType(T).IsAssignableFrom(derivedType) Then Return Nothing
                Return derivedType
            End Get
        End Property

#End Region

#End Region

#Region "Public Methods"

        Protected Overrides Function CreateModel(controllerContext As ControllerContext, bindingContext As ModelBindingContext, modelType As Type) As Object
            Dim model As Object = Nothing

            Me.BindingContext = bindingContext

            If modelType.Equals(GetType(T)) AndAlso Me.BindingType IsNot Nothing Then
                bindingContext.ModelMetadata = ModelMetadataProviders.Current.GetMetadataForType(Nothing, Me.BindingType)

                model = MyBase.CreateModel(controllerContext, bindingContext, Me.BindingType)
            Else
                model = MyBase.CreateModel(controllerContext, bindingContext, modelType)

            End If

            Return model
        End Function


        ''' <summary>
        ''' For model name "order" the key is "order.Binding"; with an empty model name it is just
        ''' "Binding".
        ''' </summary>
        Private Function GetBindingName() As String
            Dim sb As New StringBuilder

            If Not String.IsNullOrEmpty(Me.BindingContext.ModelName) Then
                sb.AppendFormat("{0}.", Me.BindingContext.ModelName)
            End If

            sb.Append("Binding")
            Return sb.ToString
        End Function

#End Region

    End Class
End Namespace
