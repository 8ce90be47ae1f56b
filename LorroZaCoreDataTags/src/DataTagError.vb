''' <summary>
''' Error codes that a DataTagException carries to classify a tag failure.
''' </summary>
Public Enum DataTagError
  Unknown = 0
  InvalidPath = 1
  InvalidParameter = 2
  InvalidDepth = 3
  InvalidObjectID = 4
  MissingObjectID = 5
  ObjectNotFound = 6
End Enum
