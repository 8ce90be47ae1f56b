Imports LorroZa.Web.Resources

''' <summary>
''' Determines whether default or themed ckEditor instances are instantiated.
''' </summary>
Public Enum RichTextEditorStyle

  ''' <summary>
  ''' Brackets are needed because Default is a Visual Basic keyword.
  ''' </summary>
  [default]

  theme

End Enum
