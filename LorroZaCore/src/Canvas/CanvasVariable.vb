Imports System.Runtime.Serialization
Imports Sydatra.Core.Security
Imports LorroZa.Core.Variables
Imports LorroZa.Services.Canvas
Imports LorroZa.Services.Variables

Namespace Canvas

    ''' <summary>
    ''' A variable of a canvas document. Its value comes from its source when the document is
    ''' loaded: the local value (tags replaced), a system variable or the rule script's context.
    ''' </summary>
    <DataContract([Namespace]:="http://schemas.example/v6.0.0/canvas")>
    Public NotInheritable Class CanvasVariable

        <DataMember(Order:=0)>
        Public Property Id As Guid

        <DataMember(Order:=1)>
        Public Property Name As String

        <DataMember(Order:=2, EmitDefaultValue:=False)>
        Public Property Description As String

        <DataMember(Order:=3)>
        Public Property Type As VariableType

        <DataMember(Order:=4)>
        Public Property Source As VariableSource

        <DataMember(Order:=5)>
        Public Property IsNullable As Boolean

        <DataMember(Order:=6, EmitDefaultValue:=False)>
        Public Property LocalValue As String

        <DataMember(Order:=7, EmitDefaultValue:=False)>
        Public Property SystemVariableID As Guid?

        ''' <summary>
        ''' The system variable's name as last seen; it is refreshed whenever the variable is loaded.
        ''' </summary>
        <DataMember(Order:=8, EmitDefaultValue:=False)>
        Public Property SystemVariableName As String

        ''' <summary>
        ''' The value for the current load; it is not stored with the design.
        ''' </summary>
        Public Property Value As Object

        Friend Sub HashDesign(ihash As IncrementalHash)
            ihash.Apply(Me.Id)
            ihash.Apply(Me.Name)
            ihash.Apply(CInt(Me.Type))
            ihash.Apply(CInt(Me.Source))
            ihash.Apply(Me.IsNullable)
            ihash.Apply(Me.LocalValue)
            ihash.Apply(Me.SystemVariableID)
        End Sub

        ''' <summary>
        ''' The design and the value that was handed out with it.
        ''' </summary>
        Friend Sub HashDynamic(ihash As IncrementalHash)
            HashDesign(ihash)
            ihash.Apply(If(Me.Value Is Nothing, Nothing, Convert.ToString(Me.Value, Globalization.CultureInfo.InvariantCulture)))
        End Sub

        Friend Sub LoadDesign()
            Me.Value = Nothing
            If Me.Source = VariableSource.System AndAlso Me.SystemVariableID.HasValue Then
                Dim sysVar As SystemVariable = SystemVariable.Load(Me.SystemVariableID.Value)
                If sysVar IsNot Nothing Then Me.SystemVariableName = sysVar.Name
            End If
        End Sub

        Friend Sub SaveDesign(rsp As SaveResponse)
            If String.IsNullOrWhiteSpace(Me.Name) Then
                rsp.AddError("A variable has no name.")
            ElseIf Not SystemVariable.Pattern.IsMatch(Me.Name) Then
                rsp.AddError("Invalid variable name: {0}", Me.Name)
            End If

            If Me.Source = VariableSource.System AndAlso Not Me.SystemVariableID.HasValue Then
                rsp.AddError("No system variable is chosen for variable: {0}", Me.Name)
            End If
        End Sub

    End Class

End Namespace
