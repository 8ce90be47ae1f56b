''' <summary>
''' Field kinds for validation errors; column errors always use Extension.
''' </summary>
Public Enum ValidationFieldType

  Extension
  Icon
  Name
  Description
  Parent
  Process
  Text

End Enum
