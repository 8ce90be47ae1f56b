' Edit-only arbiter for file properties: load fetches form info by ID, and commit maps
' InnerTarget.Document into an EditFileRequest for the same ID. A successful response writes the
' file ID and name into InnerTarget, and every response is mapped to the "scriptResponse" output.
' Load failures throw, while commit failures are only added to Errors.
Imports AutoMapper
Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Services.Canvas.Forms
Imports Sydatra.Services
Imports System.Collections.Generic
Imports LorroZa.Web.Shared.Modules.Rules

Namespace Files

    Public Class FilePropertiesDialogArbiter
        Inherits Arbiter(Of FormInfoDTO, FilePropertiesDialogUIO)

        Private _formService As IFormService = New FormServiceClient()

        Protected Overrides Function OnLoad() As FormInfoDTO
            Dim response = _formService.GetFormInfo(New FormInfoRequest With {.EntityID = ID})
            If response.HasError Then RuleViolationManager.Throw(response.Error)

            Return response.Data
        End Function

        Protected Overrides Sub OnCommit(dto As FormInfoDTO)
            Dim response = _formService.EditFile(New EditFileRequest With {
                                              .Document = Mapper.Map(Of LorroZa.Services.Canvas.DocumentDTO)(InnerTarget.Document),
                                              .FileID = ID.Value
            })

            If response.HasError Then
                Errors.AddError(response.Error)
            Else
                HandleEntityResponse(response.Data)
            End If
        End Sub

		Private Sub HandleEntityResponse(response As FileResponse)

			' Tagged "canvas-response" so FilePropertiesCanvasFeature.OnError can claim it and
			' re-raise it as a silent validation violation.
			If response.HasValidationErrors Then
				Dim tags As New Dictionary(Of String, Object)
				tags.Add("canvas-response", response)
				Errors.AddError(-1, "Canvas Errors", tags)
			Else
				Me.InnerTarget.EntityID = response.FileID
				Me.InnerTarget.EntityName = response.FileName
			End If

			Dim fileResponse = Mapper.Map(Of FileResponseUIO)(response)
			Me.Output.Add("scriptResponse", fileResponse)

			If response.HasScriptErrors Then
				For Each errorMessage In response.ScriptErrors
					Errors.AddError(-1, errorMessage)
				Next
			End If

		End Sub

	End Class

End Namespace
