Namespace Jobs

  ''' <summary>
  ''' Represents errors that occur disabling or enabling module jobs.
  ''' </summary>
  Public NotInheritable Class JobException
    Inherits Sydatra.Core.CoreException

    ''' <summary>
    ''' Creates a new instance of the <see cref="JobException" /> class.
    ''' </summary>
    '''
    ''' <param name="message">The exception message.</param>
    Public Sub New(message As String)
      ' Passes the message unchanged to the base exception.
      MyBase.New(message)
    End Sub

    ''' <summary>
    ''' Creates a new instance of the <see cref="JobException" /> class.
    ''' </summary>
    '''
    ''' <param name="format">A composite format string.</param>
    ''' <param name="args">An object array that contains zero or more objects to format.</param>
    Public Sub New(format As String, ParamArray args As Object())
      ' The base exception receives the format and arguments, so placeholders such as {0} in
      ' format are filled from args.
      MyBase.New(format, args)
    End Sub

    ''' <summary>
    ''' Creates a new instance of the <see cref="JobException" /> class.
    ''' </summary>
    '''
    ''' <param name="innerEx">The inner exception.</param>
    ''' <param name="message">The message.</param>
    Public Sub New(innerEx As Exception, message As String)
      ' Keeps the original failure as the inner exception, for example a Quartz error from
      ' unscheduling.
      MyBase.New(innerEx, message)
    End Sub

    ''' <summary>
    ''' Creates a new instance of the <see cref="JobException" /> class.
    ''' </summary>
    '''
    ''' <param name="innerEx">The inner exception.</param>
    ''' <param name="format">A composite format string.</param>
    ''' <param name="args">An object array that contains zero or more objects to format.</param>
    Public Sub New(innerEx As Exception, format As String, ParamArray args As Object())
      ' Combines the inner exception with a formatted message, as UnScheduleJob does with the job
      ' name.
      MyBase.New(innerEx, format, args)
    End Sub

  End Class 'JobException

End Namespace
