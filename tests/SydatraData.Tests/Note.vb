Imports Sydatra.Data.Entities

<Assembly: Sydatra.Data.MappingAssembly>

''' <summary>
''' An audited entity that Note.hbm.xml maps, so that SessionManager registers this assembly.
''' </summary>
Public Class Note
    Inherits AuditInfoBase(Of Note, Integer?)

    Public Overridable Property Text As String

End Class
