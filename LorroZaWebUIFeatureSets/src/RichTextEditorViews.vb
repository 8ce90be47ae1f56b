Imports LorroZa.Web.Resources

''' <summary>
''' Determines which ckEditor views are installed.
''' </summary>
Public Enum RichTextEditorViews

  ''' <summary>
  ''' Both Text and HTML views are installed. [Default]
  ''' </summary>
  both

  ''' <summary>
  ''' Only HTML view is installed.
  ''' </summary>
  html

  ''' <summary>
  ''' Only Text view is installed.
  ''' </summary>
  text

End Enum
