Imports LorroZa.Web.Resources

''' <summary>
''' Defines to a css file that contains style overrides for the ckEditor instance.
''' </summary>
Public Enum RichTextEditorTheme

  ''' <summary>
  ''' As the first member, none is 0 and is the default of an unset value.
  ''' </summary>
  none

  hub

  manage

End Enum
