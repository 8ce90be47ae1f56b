Imports Sydatra.Services

''' <summary>
''' Indicates a fault in a service call
''' </summary>
Public NotInheritable Class ServiceException
  Inherits Exception

  ''' <summary>
  ''' Codes below zero are logged as errors by ServiceOperation; zero and above are only returned
  ''' to the caller.
  ''' </summary>
  Public Sub New(code As Integer, message As String)
    MyBase.New(message)
      Me.Code = code
  End Sub

  ''' <summary>
  ''' String.Format throws if fmt refers to more arguments than are passed.
  ''' </summary>
  Public Sub New(code As Integer, fmt As String, ParamArray args() As Object)
    MyBase.New(String.Format(fmt, args))
      Me.Code = code
  End Sub

  Public Sub New(innerEx As Exception, code As Integer, message As String)
    MyBase.New(message, innerEx)
      Me.Code = code
  End Sub

  Public Sub New(innerEx As Exception, code As Integer, fmt As String, ParamArray args() As Object)
    MyBase.New(String.Format(fmt, args), innerEx)
      Me.Code = code
  End Sub


  Public Property Code As Integer

  ''' <summary>
  ''' Codes that services of several kinds answer. INTERNAL_ERROR is the -1 that ServiceOperation
  ''' answers for any other exception.
  ''' </summary>
  Public Const INTERNAL_ERROR As Integer = -1
  Public Const EXECUTE_FAILED As Integer = -2
  Public Const ENTITY_INACTIVE As Integer = 1
  Public Const ENTITY_DELETED As Integer = 2

  Public Enum Codes
    NotFound = 1
  End Enum

  ''' <summary>
  ''' Each the code of the selection list service contract's error, which the list editor maps to its fields.
  ''' </summary>
  Public Enum ExceptionReason
    ValidationError = 5 ' ISelectionListService.Error.ListNotAlterable
    PropertyValueRequired = 7 ' ISelectionListService.Error.NameRequired
    PropertyValueTooLong = 2 ' ISelectionListService.Error.InvalidName
    PropertyValueOutOfRange = 1 ' ISelectionListService.Error.InvalidCustomID
    PropertyValueNotUnique = 0 ' ISelectionListService.Error.DuplicateCustomID
    DescriptionTooLong = 3 ' ISelectionListService.Error.InvalidDescription
    RecordDoesNotExist = 6 ' ISelectionListService.Error.ListNotFound
    AssociationExists = 4 ' ISelectionListService.Error.ListInUse
  End Enum

  Public Property Tags As Dictionary(Of String, Object)

  ''' <summary>
  ''' Stores the Guid in its string form.
  ''' </summary>
  Public Function AddTag(key As String, id As Guid) As ServiceException
    Return AddTag(key, id.ToString())
  End Function

  ''' <summary>
  ''' Creates the dictionary on first use; a repeated key overwrites the earlier value. Returns Me
  ''' so calls can be chained.
  ''' </summary>
  Public Function AddTag(key As String, val As Object) As ServiceException
    If Tags Is Nothing Then
      Tags = New Dictionary(Of String, Object)
    End If
    Tags(key) = val
    Return Me
  End Function

  ''' <summary>
  ''' Nothing is ignored. The first call copies the given dictionary, so later changes to it are
  ''' not seen here.
  ''' </summary>
  Public Function AddTags(tags As IDictionary(Of String, Object)) As ServiceException
    If tags IsNot Nothing Then
      If Me.Tags Is Nothing Then
        Me.Tags = New Dictionary(Of String, Object)(tags)
      Else
        For Each tag In tags
          Me.Tags(tag.Key) = tag.Value
        Next
      End If
    End If
    Return Me
  End Function

  Friend Function ToServiceError() As ServiceError
    Return New ServiceError(Code, Message).AddTags(Tags)
  End Function

End Class
