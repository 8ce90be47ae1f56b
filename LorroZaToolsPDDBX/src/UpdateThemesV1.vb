Imports System.Data.SqlClient

Imports Sydatra.Logging

Friend NotInheritable Class UpdateThemesV1
  Implements IDbxAction

  Private ReadOnly Log As ILog = LogManager.GetLogger(Of UpdateThemesV1)()

  Public Sub Execute(dal As DAL, name As String) Implements IDbxAction.Execute
    'dev versions accept back port fixes
    'if formal builds ok, dev builds don't apply
    If GetVersion() = GetBaseVersion() Then
      LogFile.Info("Does not apply to 'dev' builds.") : Exit Sub
    End If

    'ignore builds after 6.2.0.71 (ugh, that should have been obsolete with a more formal DBX action)
    If DBX.FromVersion > New Version("6.2.0.71") Then
      LogFile.Info("Does not apply to builds > 6.2.0.71.") : Exit Sub
    End If

    If DBX.FromVersion > New Version("6.2.0.0") Then
      LogFile.Info("Deleting obsolete themes.")
      DeleteThemes(dal)
    End If

    dal.ExecuteScript("InstallThemes")
  End Sub

  Private Sub DeleteThemes(dal As DAL)
    Dim sql As String = <![CDATA[
DELETE [dbo].[Theme];
]]>.Value

    ' Removes every Theme row. InstallThemes then fills the table again.
    dal.ExecuteNonQuery(sql)
  End Sub

End Class
