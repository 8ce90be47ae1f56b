Imports System
Namespace Personalization
  ''' <summary>
  ''' Describes the behavior that occurs when you create a new entity through the New button in the Explorer.
  ''' </summary>
  Public Enum OnCreateBehavior

    ''' <summary>
    ''' Indicates the system should apply the default behavior for the entity type.
    ''' </summary>
    [Default]

    ''' <summary>
    ''' Indicates the system should always prompt you to select a form to drive the creation of a new entity.
    ''' </summary>
    Prompt

    ''' <summary>
    ''' Indicates the system should never prompt you to select a form to drive the creation of a new entity.
    ''' </summary>
    NoPrompt

  End Enum

End Namespace
