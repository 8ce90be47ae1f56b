Imports System.Runtime.Serialization

Namespace Canvas.Forms

  ''' <summary>
  ''' Represents the parameters of an interactive button.
  ''' </summary>
  ''' 
  <DataContract(Name := "FormButton", Namespace := "http://schemas.vendor.example/v5.3.0/services")>
  Public NotInheritable Class FormButtonDTO
    Inherits FormElementDTO

#Region " Properties "

    ''' <summary>
    ''' Gets or sets whether the form button is secured.
    ''' </summary>
    ''' 
    <DataMember()>
    Public Property EnforceSecurity As Boolean

    ''' <summary>
    ''' Gets or sets the form button's script.
    ''' </summary>
    ''' 
    <DataMember()>
    Public Property Script As New FormScriptDTO

#End Region

#Region " Errors "

    ''' <summary>
    ''' Identifies an error that affects the form button.
    ''' </summary>
    ''' 
    Public Enum [Error]

      ''' <summary>
      ''' The error is related to the button's script.
      ''' </summary>
      ''' 
      ScriptID

    End Enum

#End Region

  End Class

End Namespace
