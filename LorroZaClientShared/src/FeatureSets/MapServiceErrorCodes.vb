' Turns a service error into a validation violation on a model property, with a message looked up
' from resources by service type when one is set. Both constructors hand their codes to the base
' class and keep the service type, which HandleError then uses to build the message.
Imports LorroZa.Web.UI.FeatureSets.Editors.Modifiers
Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Web
Imports LorroZa.Web.Resources

Namespace FeatureSets
  Public Class MapServiceErrorCodes
    Inherits MapErrorCodes

#Region " Constructors "

    Public Sub New(serviceType As Type, errorCode As Integer)

      MyBase.New(errorCode)
      _serviceType = serviceType

    End Sub

    Public Sub New(serviceType As Type, ParamArray errorCodes As Integer())

      MyBase.New(errorCodes)
      _serviceType = serviceType

    End Sub

#End Region

#Region " Private Members "

    ''' <summary>
    ''' Stays Nothing when a caller passes no type, and then the service's own error text is used
    ''' unchanged.
    ''' </summary>
    Private _serviceType As Type = Nothing

#End Region

#Region " Properties "

    Private ReadOnly Property ServiceType() As Type
      Get
        Return _serviceType
      End Get
    End Property

#End Region

#Region " Overrides "

    Public Overrides Sub HandleError(model As Object, attribute As IMapErrorCodes, serviceError As IErrorCode, propertyName As String)

      Dim message As String = GetErrorMessage(Me.ServiceType, serviceError)
      ' The violation is recorded in the shared RuleViolationManager collection, tied to the model
      ' and property name.
      RuleViolationManager.ValidationViolations.Add(New ValidationViolation(model, propertyName, message))

    End Sub

    Private Shared Function GetErrorMessage(serviceType As Type, serviceError As IErrorCode) As String

      If serviceType IsNot Nothing Then
        ' The service's own message goes along with the type and code to the resource lookup.
        Return ResourceMessage.GetMessage(serviceType, serviceError.ErrorCode, serviceError.ErrorMessage)
      Else
        Return serviceError.ErrorMessage
      End If

    End Function

#End Region

  End Class
End Namespace
