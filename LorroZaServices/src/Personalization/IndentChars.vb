Imports System
Namespace Personalization
  ''' <summary>
  ''' Describes the characters that are used to indent form labels.
  ''' </summary>
  Public Enum IndentChars

    ''' <summary>
    ''' Indicates tab characters are used to indent form labels.
    ''' </summary>
    Tabs

    ''' <summary>
    ''' Indicates space characters are used to indent form labels.
    ''' </summary>
    Spaces

  End Enum

End Namespace
