' Carries three on/off system flags as a data contract named SystemFlags; each auto-property is a
' DataMember and stays False unless set.
Imports System.Runtime.Serialization

Namespace Settings

    ''' <summary>
    ''' Represents a collection of system flags.
    ''' </summary>
    
    <DataContract([Namespace]:="http://schemas.garvira.com/v5.3.0/services", Name:="SystemFlags")>
    Public NotInheritable Class SystemFlagsDTO
        <DataMember()>
        Public Property CustomForm As Boolean
        <DataMember()>
        Public Property HtmlTemplateForm As Boolean
        <DataMember()>
        Public Property ProcessKeyHiddenFolders As Boolean
    End Class

End Namespace
