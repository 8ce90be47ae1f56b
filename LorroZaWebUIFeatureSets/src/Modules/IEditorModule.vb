Namespace Modules
  Public Interface IEditorModule

    ''' <summary>
    ''' Modules hook continue processing during this event.
    ''' </summary>
    Sub OnLoad(args As EditorModuleEventArgs)
    Sub OnLoadComplete(args As EditorModuleEventArgs)
    ''' <summary>
    ''' Takes the same args as OnLoad and OnLoadComplete.
    ''' </summary>
    Function AllowModuleExecution(args As EditorModuleEventArgs) As Boolean

  End Interface
End Namespace
