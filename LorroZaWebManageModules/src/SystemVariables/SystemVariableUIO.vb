Imports LorroZa.Services.Variables

Namespace SystemVariables
  ''' <summary>
  ''' A variable as its editors see it; MappingRegistrar maps it to and from VariableDTO by name.
  ''' </summary>
  Public Class SystemVariableUIO
    Public Property ID As Guid?
    Public Property Name As String
    Public Property Description As String
    Public Property Type As VariableType
    Public Property Value As String
    Public Property CreatedBy As String
    Public Property CreatedDate As Date?
    Public Property ChangedBy As String
    Public Property ChangedDate As Date?
  End Class
End Namespace
