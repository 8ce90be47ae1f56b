' Represents a canvas action that names a plugin and carries its parameters, serialized as a data
' contract. IsValid rejects markup in the identifiers and stops at the first bad parameter.
' LoadActual and LoadDesign first confirm that the plugin is registered, then pass each parameter
' the same element and error prefix. GetReportID and GetScriptIDs read references out of typed
' parameters, and both produce nothing when the action's ID is blank.
Imports System.Runtime.Serialization
Imports Sydatra.Core.Extensions

Namespace Canvas

    <DataContract([Namespace]:="http://schemas.vendor.example/v6.0.0/canvas")>
    Public NotInheritable Class Action

        <DataMember(Order:=1, EmitDefaultValue:=False)>
        Public Property [ID] As String

        <DataMember(Order:=2, EmitDefaultValue:=False)>
        Public Property PluginID As String

        <DataMember(Order:=3)>
        Public Property Parameters As New ParameterCollection

        ''' <summary>
        ''' Only the first Report-typed parameter is examined. A value of "42" yields 42, while
        ''' "abc" yields Nothing without checking any later Report parameter.
        ''' </summary>
        Public Function GetReportID() As Integer?
            If Not String.IsNullOrWhiteSpace(ID) Then
                For Each p In Parameters
                    If p.Type = Services.Canvas.ParameterType.Report Then
                        Dim value = CType(p.Value, String)
                        Dim reportID As Integer
                        If Integer.TryParse(value, reportID) Then
                            Return reportID
                        End If
                        Return Nothing
                    End If
                Next
            End If

            Return Nothing
        End Function

        ''' <summary>
        ''' At most one error is added to the element per call, because the first failure returns
        ''' False immediately, whether it is markup in the identifiers or an invalid parameter.
        ''' </summary>
        Public Function IsValid(e As Element) As Boolean
            If {[ID], PluginID}.ContainsMarkup Then
                e.AddError(My.Resources.ELEMENT_NOT_VALID)
                Return False
            End If

            For Each p In Parameters
                If Not p.IsValid() Then
                    e.AddError(My.Resources.ELEMENT_NOT_VALID)
                    Return False
                End If
            Next

            Return True
        End Function

        Public Sub LoadActual(ctx As ICanvasContext, e As Element, prefix As String)
            ' The plugin is looked up only to confirm that it exists. When it is missing, one
            ' prefixed error is recorded and no parameter is loaded.
            Dim plugin = Sydatra.Core.Plugins.PluginRegistry.GetPlugin(PluginID)
            If plugin Is Nothing Then
                e.AddError(String.Format("{0}: {1} plugin not found.", prefix, PluginID))
                Return
            End If

            For Each p In Parameters
                p.LoadActual(ctx, e, prefix)
            Next
        End Sub

        Public Sub LoadDesign(e As Element, prefix As String, code As Integer)
            Dim plugin = Sydatra.Core.Plugins.PluginRegistry.GetPlugin(PluginID)
            If plugin Is Nothing Then
                e.AddError(code, String.Format("{0}: {1} plugin not found.", prefix, PluginID))
                Return
            End If

            For Each p In Parameters
                p.LoadDesign(e, prefix, code)
            Next
        End Sub

        ''' <summary>
        ''' Unlike GetReportID, this lazily yields every RuleScript-typed parameter whose value
        ''' parses as a Guid, and skips values that do not parse.
        ''' </summary>
        Public Iterator Function GetScriptIDs() As IEnumerable(Of Guid)
            If Not String.IsNullOrWhiteSpace(ID) Then
                For Each p In Parameters
                    If p.Type = Services.Canvas.ParameterType.RuleScript Then
                        Dim value = CType(p.Value, String)
                        Dim scriptID As Guid
                        If Guid.TryParse(value, scriptID) Then
                            Yield scriptID
                        End If
                    End If
                Next
            End If
        End Function

    End Class

    ''' <summary>
    ''' Named collection type so that each item serializes under the element name Parameter.
    ''' </summary>
    <CollectionDataContract([Namespace]:="http://schemas.vendor.example/v6.0.0/canvas", ItemName:="Parameter")>
    Public NotInheritable Class ParameterCollection
        Inherits List(Of ActionParameter)
    End Class

End Namespace
