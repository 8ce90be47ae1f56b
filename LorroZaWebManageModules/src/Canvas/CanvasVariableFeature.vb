' Provides the editor form for one canvas variable, binding its name, source, type, value fields
' and description to the Target record. Load copies Target into the properties, then replaces Type
' with the type forced by the arbiter's "dataType" property when one is set. Save copies the
' properties back and warns when another variable in the arbiter's "variables" JSON list has the
' same name, ignoring case. The predicate functions are named in the Lock, Ignore and Required
' attributes to show, hide or lock fields, and SetInitializationData supplies the option lists
' named by the ListEditor attributes.
Imports LorroZa.Services.Canvas
Imports LorroZa.Services.Variables
Imports LorroZa.Web.Manage.Modules.SystemVariables
Imports LorroZa.Web.UI.Canvas
Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Web.UI.FeatureSets.Editors
Imports LorroZa.Web.UI.FeatureSets.Editors.Modifiers
Imports Newtonsoft.Json
Imports LorroZa.Web.UI.FeatureSets.ResourceResolvers

Namespace Canvas
    <ResourceAssignment(GetType(CanvasRx), "Variable")>
    Public Class CanvasVariableFeature
        Inherits LorroZa.Web.UI.FeatureSets.Feature(Of CanvasVariable)

#Region " Private Variables "
        Private _list As List(Of CanvasVariable)
#End Region

#Region " Public Properties "

        ''' <summary>
        ''' The pattern accepts names such as "_x1" or "Total2" but rejects "2Total" or "my-var",
        ''' since the first character must be a letter or underscore and the rest letters, digits or
        ''' underscores.
        ''' </summary>
        <Order(1), Modifiers.Required, RegularExpression("^[A-Za-z_][A-Za-z0-9_]*$", ErrorMessage:="Cannot start with a number and may contain only letter, number, and underscore characters."), StringEditor()>
        Public Property Name As String
        <Order(2), OnChangePostback(False), Lock("IsCreateRequired", False), ListEditor("variableSource")>
        Public Property Source As VariableSource
        <Order(3), OnChangePostback(False), Ignore("IsSystemVariable", True), Lock("IsDataTypeLocked", True), ListEditor("variableType")>
        Public Property Type As VariableType
        <Order(4), Ignore("IsLocalVariable", False), StringEditor(AllowDataTags:=True)>
        Public Property LocalValue As String
        <Order(5), Modifiers.Required("IsSystemVariable", True), Ignore("IsSystemVariable", False), SystemVariableEditor("SystemVariableName")>
        Public Property SystemVariableID As Guid?
        <Order(6), BooleanEditor()>
        Public Property IsNullable As Boolean
        <Order(7), TextAreaEditor>
        Public Property Description As String
        ''' <summary>
        ''' Has no editor attribute; it is carried through Load and Save alongside SystemVariableID,
        ''' whose SystemVariableEditor names this property.
        ''' </summary>
        Public Property SystemVariableName As String

        Private ReadOnly Property Variables As List(Of CanvasVariable)
            Get
                EnsureVariableList()
                Return _list
            End Get
        End Property
#End Region

        Public Sub New(parent As TargetContext)
            MyBase.New(parent)

        End Sub

        Public Overrides Sub Load()
            Name = Target.Name
            Description = Target.Description
            Source = Target.Source
            SystemVariableID = Target.SystemVariableId
            SystemVariableName = Target.SystemVariableName
            IsNullable = Target.IsNullable
            LocalValue = Target.LocalValue
            Type = Target.Type
            ' For example, if "dataType" holds the integer of VariableType.Number, Type becomes
            ' Number whatever Target.Type held; CType converts the integer to the enum.
            If HasSpecificDataType() Then
                Type = CType(SpecificDataType().Value, VariableType)
            End If
        End Sub

        Public Overrides Sub Save()
            Target.Name = Name
            Target.Description = Description
            Target.Source = Source
            Target.SystemVariableId = SystemVariableID
            Target.SystemVariableName = SystemVariableName
            Target.IsNullable = IsNullable
            Target.LocalValue = LocalValue
            Target.Type = Type
            ' The check runs after Target has already been updated and only adds a warning, so the
            ' save goes ahead. Comparing Ids excludes the variable itself, so keeping its own name
            ' raises no warning, while another entry named "Total" makes "total" warn.
            If isDuplicateName() Then
                Errors.AddWarning("Name", String.Format("The name ""{0}"" is already in use.", Name), Nothing)
            End If
        End Sub

        Public Function IsSystemVariable() As Boolean
            Return Source = VariableSource.System
        End Function

        Public Function IsLocalVariable() As Boolean
            Return Source = VariableSource.Local
        End Function

        ''' <summary>
        ''' HasSpecificDataType, IsDataTypeLocked and the forced type in Load all derive from this
        ''' value.
        ''' </summary>
        Public Function SpecificDataType() As Integer?
            Return Arbiter.Properties.GetValue(Of Integer?)("dataType")
        End Function

        Public Function HasSpecificDataType() As Boolean
            Return SpecificDataType().HasValue
        End Function

        Public Function IsDataTypeLocked() As Boolean
            ' Not binds tighter than Or, so this reads (Not IsCreateRequired()) Or
            ' HasSpecificDataType(); the type stays editable only when IsCreateRequired returns
            ' True and no data type is forced, and Or evaluates both calls.
            Return Not IsCreateRequired() Or HasSpecificDataType()
        End Function


        ''' <summary>
        ''' The keys "variableSource" and "variableType" must match the ListEditor arguments on
        ''' Source and Type, and Dictionary.Add throws on a key already present.
        ''' </summary>
        Protected Overrides Sub SetInitializationData(data As System.Collections.Generic.Dictionary(Of String, Object))
            MyBase.SetInitializationData(data)
            Dim list As New EditorList
            list.Add(New EditorListItem("Local", VariableSource.Local))
            list.Add(New EditorListItem("System", VariableSource.System))
            list.Add(New EditorListItem("Context", VariableSource.Context))
            data.Add("variableSource", list)

            list = New EditorList
            list.Add(New EditorListItem("Boolean", VariableType.Boolean))
            list.Add(New EditorListItem("Date", VariableType.Date))
            list.Add(New EditorListItem("Number", VariableType.Number))
            list.Add(New EditorListItem("String", VariableType.String))
            data.Add("variableType", list)
        End Sub

        ''' <summary>
        ''' Same parsing as the arbiter's list, read through Arbiter.Properties; errors are
        ''' swallowed and a Nothing result becomes an empty list.
        ''' </summary>
        Private Sub EnsureVariableList()
            Try
                Dim json As String = Arbiter.Properties.GetValue(Of String)("variables")
                _list = JsonConvert.DeserializeObject(Of List(Of CanvasVariable))(json)
            Catch ex As Exception
            End Try
            _list = If(_list, New List(Of CanvasVariable))
        End Sub

        Private Function getRecordByID(id As Guid?) As CanvasVariable
            ' A Nothing id matches no record, since HasValue is checked before comparing.
            Return Variables.Where(Function(o) (id.HasValue AndAlso o.Id = id.Value)).FirstOrDefault
        End Function

        Private Function getRecordByName(name As String) As CanvasVariable
            ' Both sides are lowercased, so the match ignores case; a Nothing name matches
            ' nothing.
            Return Variables.Where(Function(o) (name IsNot Nothing AndAlso o.Name.ToLower() = name.ToLower())).FirstOrDefault
        End Function

        Private Function isDuplicateName() As Boolean
            Return (Variables.Where(Function(o) (o.Id <> Target.Id AndAlso
                                                 String.Equals(o.Name, Name, StringComparison.OrdinalIgnoreCase))).Count > 0)
        End Function
    End Class
End Namespace
