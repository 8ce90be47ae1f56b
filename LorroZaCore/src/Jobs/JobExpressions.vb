' Maps cron expressions to summary text and stores the whole map as one system setting, read with
' Load and written back with Save.
Imports System.Collections.Generic
Imports System.Runtime.Serialization
Imports LorroZa.Core.Settings

Namespace Jobs

    ''' <summary>
    ''' Serializes each pair as an Item element that holds an Expression and a Summary.
    ''' </summary>
    <CollectionDataContract(
        Namespace:="http://schemas.garvira.com/v5.2/Core",
        ItemName:="Item",
        KeyName:="Expression",
        ValueName:="Summary")>
    Public NotInheritable Class JobExpressions
        Inherits Dictionary(Of String, String)

#Region " Constants "

        Private Const SETTING_ID As String = "jobs.cron.expressions"

#End Region

#Region " Constructors "

        Public Sub New()
            ' Keys compare ordinally and ignore case, so expressions that differ only in letter
            ' case share one entry.
            MyBase.New(StringComparer.OrdinalIgnoreCase)
        End Sub

#End Region

#Region " Methods "

        Public Shared Function Load() As JobExpressions
            Return SystemSetting.GetObject(Of JobExpressions)(SETTING_ID)
        End Function

        Public Sub Save()
            SystemSetting.SetObject(Of JobExpressions)(SETTING_ID, Me)
        End Sub

#End Region

    End Class

End Namespace
