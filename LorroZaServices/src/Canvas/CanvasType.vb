Namespace Canvas

  ''' <summary>
  ''' Specifies the supported canvas types.
  ''' </summary>
  Public Enum CanvasType
    ''' <summary>
    ''' Explorer is 0, so an unset CanvasType field reads as Explorer.
    ''' </summary>
    Explorer = 0
    [Global] = 1
    Create = 2
    Properties = 3
    ListData = 4
    DocType = 5
    ''' <summary>
    ''' None and Form name the canvas of an explorer folder's form (GeneralCanvas): the elements that
    ''' belong on it (form and decision buttons, process views) and its designer name it so.
    ''' </summary>
    None = GeneralCanvas
    [Empty] = 7
    Form = GeneralCanvas
    Process = 9
    View = 10
    Dash = 11
    Prop = 12
    Component = 13
    Workspace = 14
    Wizard = 15
    Layout = 16
    DataGrid = 17
    GeneralCanvas = 18
    Documents = 19
    [Type] = 20
    List = 21
    Dialog = 22
    ListExtension = 23
    ListForm = 24
    Modal = 25
    Page = 26
  End Enum

End Namespace
