Namespace Editors

  ''' <summary>
  ''' OnlyHTML comes first, so it is 0 and is the default of an unset value.
  ''' </summary>
  Public Enum ReportSelectorFilter

    ''' <summary>
    ''' Excludes all reports that are not HTML based.
    ''' </summary>
    OnlyHTML

    ''' <summary>
    ''' Excludes all reports that are HTML based.
    ''' </summary>
    NotHTML

  End Enum
End Namespace
