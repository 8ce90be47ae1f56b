' Collects name-value pairs from a worksheet named (vars) into the task cache. All of the work
' happens during validation; import does nothing.
Imports LorroZa.Core
Imports Aspose.Cells

Namespace Loaders

   ''' <summary>
   ''' Validates the variables worksheet.
   ''' </summary>
   ''' 
   Friend NotInheritable Class VariableLoader
      Inherits DataLoader

#Region "Fields and Types"

      Private Enum Column
         Name = 0
         Value = 1
      End Enum

#End Region 'Fields and Types

#Region "Constructors"

      ''' <summary>
      ''' The constructor is private, so instances come only from Init.
      ''' </summary>
      Private Sub New(task As DataLoaderTask, worksheet As Worksheet)
         MyBase.New(task, worksheet)
      End Sub

#End Region 'Constructors

#Region "Methods"

      Friend Shared Function Init(task As DataLoaderTask) As Integer
         Dim ws As Worksheet = task.Workbook.Worksheets("(vars)")
         ' A missing sheet, or one that is not a plain worksheet such as a chart sheet, yields 0
         ' without any validation.
         If ws Is Nothing OrElse ws.Type <> SheetType.Worksheet Then
            Return 0
         End If

         Dim ldr As New VariableLoader(task, ws)
         Return ldr.Validate()
      End Function

      ' Method - OnImport
      '
      Protected Overrides Sub OnImport()
      End Sub

      ' Method - OnValidate
      '
      Protected Overrides Sub OnValidate()
         For row As Integer = 1 To MaxDataRow
            Dim key As String = GetString(row, Column.Name, False)
            If key Is Nothing Then
               Continue For
            End If

            Dim text As String = GetString(row, Column.Value, False)
            ' Rows with a blank name or a blank value are skipped. When AddVariable returns False
            ' for a name that is already defined, the error is reported on the Name cell.
            If text Is Nothing Then
               Continue For
            End If

            If Not Task.Cache.AddVariable(key, text) Then
               AddError(row, Column.Name, "Variable already defined!")
            End If
         Next
      End Sub

#End Region 'Methods

   End Class

End Namespace
