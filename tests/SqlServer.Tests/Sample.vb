<Assembly: Sydatra.Data.MappingAssembly>

''' <summary>
''' A row of every column type that the program's mappings use, mapped by Sample.hbm.xml.
''' </summary>
Public Class Sample
    Public Overridable Property Id As Integer
    Public Overridable Property Name As String
    Public Overridable Property Big As Long
    Public Overridable Property Flag As Boolean
    Public Overridable Property Key As Guid
    Public Overridable Property [When] As Date
    Public Overridable Property Amount As Decimal
    Public Overridable Property Ratio As Double
    Public Overridable Property Data As Byte()
End Class
