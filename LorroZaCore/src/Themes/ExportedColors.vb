Imports System.Runtime.Serialization

Namespace Themes

    ''' <summary>
    ''' Contains a collection of theme colors, plus the version of LorroZa.
    ''' This can be exported, imported to a different system and used as is.
    ''' </summary>
    ''' 
    <DataContract([Namespace]:="http://schemas.garvira.com/v5.2/Core")>
    Public NotInheritable Class ExportedColors

        ''' <summary>
        ''' Gets or sets the branding colors
        ''' </summary>
        ''' 
        <DataMember(Order:=1)>
        Public Property Branding As String


        ''' <summary>
        ''' Gets or sets the custom colors
        ''' </summary>
        ''' 
        <DataMember(Order:=2)>
        Public Property Custom As ThemeColors


        ''' <summary>
        ''' Gets or sets the version of PD exporting the colors
        ''' </summary>
        ''' 
        <DataMember(Order:=3)>
        Public Property Version As Version

    End Class

End Namespace
