Imports System.IO
Imports Sydatra.Services
Imports log4net
Imports log4net.Appender
Imports log4net.Config
Imports log4net.Core
Imports log4net.Repository.Hierarchy

Namespace Internals
''' <summary>
''' Static-only helper; the private constructor stops anyone from creating an instance.
''' </summary>
Public NotInheritable Class LogConfigurator

  Private Sub New()
  End Sub

  ''' <summary>
  '''   Configures Log4Net using the config file (if it hasn't already been configured)
  ''' </summary>
  Public Shared Function Configure() As Boolean

    With LogManager.GetRepository()
      ' When log4net is already configured this returns False and changes nothing, so calling it
      ' more than once is harmless.
      If .Configured Then Return False
    End With

    '' Configure using config file ...
    XmlConfigurator.Configure()

    '' Let the log file be read while it is written (the event log page reads it) ...

    SetLockingModel ("LogFile")

    '' Configure logger(s) not included in config file ...

    SetLevel ("NHibernate", Level.Warn)
    ' These more specific loggers override the NHibernate Warn level above for their own part of
    ' the hierarchy.
    SetLevel ("NHibernate.Cache.ReadWriteCache", Level.Error)
    SetLevel ("NHibernate.Engine.StatefulPersistenceContext.ProxyWarnLog", Level.Error)
    SetLevel ("NHibernate.Util.ADOExceptionReporter", Level.Off)
    SetLevel ("NHibernate.AdoNet.AbstractBatcher", Level.Off)

    Return True

  End Function


  Public Shared Sub SetProperty (ByVal name As String, ByVal value As String)
    ' Global properties are seen by every thread and can be used in layout patterns.
    log4net.GlobalContext.Properties (name) = value
  End Sub


#Region " Properties "

  ''' <summary>
  '''   Gets the file that the "LogFile" appender writes
  ''' </summary>
  Public Shared Function GetLogFilePath() As String
    Return GetLogFile ("LogFile")
  End Function

#End Region


#Region " Methods "


  '' Returns the first appender matching the specified name
  Private Shared Function GetAppender (Of T As IAppender) (ByVal name As String) As T
    Return GetAppenders (Of T)() _
    .Where (Function (app) app.Name = name) _
    .FirstOrDefault()
  End Function


  '' Returns all appenders of type T
  Private Shared Function GetAppenders (Of T As IAppender)() As IEnumerable (Of T)
    ' Only appenders attached to the root logger are searched.
    Return DirectCast (LogManager.GetRepository(), Hierarchy).Root.Appenders.OfType (Of T)()
  End Function


  '' Determines the logfile for the specified file appender
  Private Shared Function GetLogFile (ByVal name As String) As String
    Return GetAppender (Of FileAppender) (name)?.File
  End Function


  '' Sets the level for the specified logger
  Private Shared Sub SetLevel (ByVal name As String, ByVal level As Level)
    ' Only loggers the config file did not already create are changed, so levels set in the config
    ' file win.
    If LogManager.Exists (name) IsNot Nothing Then Return
    SetLevel (LogManager.GetLogger (name), level)
  End Sub


  '' Sets the level for the specified logger
  Private Shared Sub SetLevel (ByVal log As ILog, ByVal level As Level)
    ' Assumes the default Hierarchy repository; DirectCast throws for any other logger type.
    DirectCast (log.Logger, log4net.Repository.Hierarchy.Logger).Level = level
  End Sub


  Private Shared Sub SetLockingModel (ByVal name As String)
    Dim appender = GetAppender (Of FileAppender) (name)
    If appender IsNot Nothing Then
      ' MinimalLock holds the file only while writing, so other processes can share the log;
      ' ActivateOptions applies the change.
      appender.LockingModel = New FileAppender.MinimalLock()
      appender.ActivateOptions()
    End If
  End Sub

#End Region


End Class
End Namespace
