' Describes an object that holds a target and its pristine counterpart, properties, attributes,
' output and error codes. It offers the calls Load, Loaded, Save, Commit, Create and Complete.
Imports System

Public Interface IArbiter

  Property Target() As Object
  ReadOnly Property PristineTarget() As Object
  Property TargetType() As String
  ReadOnly Property Type() As String
  ReadOnly Property Properties() As ArbiterProperties
  ReadOnly Property Output() As OutputCollection
  ReadOnly Property Errors() As ErrorCodeCollection

  Sub Load()
  Sub Loaded()
  Sub Save()
  Sub Commit()
  Sub Create()
  Sub Complete()


  Function GetTargetType() As System.Type

  ReadOnly Property Attributes() As ArbiterAttributes

  Function IsCreateRequired() As Boolean

End Interface
