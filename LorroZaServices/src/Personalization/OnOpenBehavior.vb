Imports System
Namespace Personalization
  ''' <summary>
  ''' Describes the behavior that occurs when you double-click an item in the file explorer.
  ''' </summary>
  Public Enum OnOpenBehavior

    ''' <summary>
    ''' Indicates the system will navigate to the item in the file explorer.
    ''' </summary>
    Explorer

    ''' <summary>
    ''' Indicates the system will open a new browser window.
    ''' </summary>
    NewWindow

  End Enum

End Namespace
