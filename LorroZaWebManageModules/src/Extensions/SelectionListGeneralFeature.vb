' Edits a selection list's data type, name, custom ID and description, copying each value to and
' from the list on load and save. The data type is chosen from a dropdown. Its options are sent as
' initialization data under a shared key, which links the ListEditor attribute to
' SetInitializationData.
Imports System.Collections.Generic
Imports LorroZa.Services.Extensions
Imports LorroZa.Web.Resources
Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Web.UI.FeatureSets.Editors
Imports LorroZa.Web.UI.FeatureSets.Editors.Modifiers
Imports LorroZa.Web.UI.FeatureSets.ResourceResolvers

Namespace Extensions

    <ResourceAssignment(GetType(Features), "List")>
    Public Class SelectionListGeneralFeature
        Inherits Feature(Of SelectionListUIO)

        ''' <summary>
        ''' The ListEditor attribute and SetInitializationData must both use this same key string.
        ''' </summary>
        Private Const DATA_TYPE_LIST_ID As String = "dataTypeList"

        Public Sub New(target As TargetContext)
            MyBase.New(target)
        End Sub


        <Order(1), Required(), OnChangePostback(False), ListEditor(DATA_TYPE_LIST_ID)>
        Public Property DataType As Integer

        <Order(2), Required(), MapErrorCodes(7, 2), StringEditor(Max:=100)>
        Public Property Name As String

        <Order(3), CustomId(), MapErrorCodes(0, 1), StringEditor(Max:=50)>
        Public Property CustomID As String

        <Order(4), MapErrorCodes(3), TextAreaEditor(Max:=1000)>
        Public Property Description As String


        Public Overrides Sub Load()
            Name = Target.Name
            CustomID = Target.CustomID
            ' The enum converts to Integer here and back in Save, so the dropdown's values are the
            ' enum's numeric values.
            DataType = Target.DataType
            Description = Target.Description
        End Sub

        Public Overrides Sub Save()
            Target.Name = Name
            Target.CustomID = CustomID
            Target.DataType = DataType
            Target.Description = Description
        End Sub

        ' Data
        Protected Overrides Sub SetInitializationData(data As Dictionary(Of String, Object))
            ' Dictionary.Add throws if this key is already present in the data.
            data.Add(DATA_TYPE_LIST_ID, GenerateDataTypeList())
        End Sub

        ''' <summary>
        ''' Each option pairs a fixed English label with a ListDataType value. The order here is the
        ''' order shown in the dropdown.
        ''' </summary>
        Private Function GenerateDataTypeList() As List(Of ListItem)
            Dim list As List(Of ListItem)

            list = New List(Of ListItem) From {
                New ListItem("Date", ListDataType.DateTime),
                New ListItem("Decimal", ListDataType.Decimal),
                New ListItem("Integer (32-bit)", ListDataType.Int32),
                New ListItem("Integer (64-bit)", ListDataType.Int64),
                New ListItem("String", ListDataType.String)
            }

            Return list
        End Function

    End Class


End Namespace
