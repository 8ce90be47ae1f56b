' Groups a target context's loaded editors by group id and captures the feature set's
' initialization data. The context constructor calls Initialize, which stores the context, builds
' the editor dictionary from it, then replaces Initializers and sets Initialized. The
' parameterless constructor leaves Context and Editors as Nothing until they are assigned. Output
' reads through the context's arbiter, so it needs a context.
Imports System.Collections.Generic
Imports LorroZa.Web.UI.FeatureSets.Modules
Public Class TargetEditor

  Private _Initialized As Boolean
  Private _Context As TargetContext
  Private _Initializers As IDictionary(Of String, Object)
  Private _Editors As Dictionary(Of String, List(Of Editor))
  Private _Errors As New List(Of ValidationViolation)

#Region "Ctor"

  Public Sub New()
    Me.Initializers = New Dictionary(Of String, Object)
  End Sub

  Public Sub New(context As TargetContext)
    ' Placeholder so Initializers is never Nothing; Initialize replaces it with the feature set's
    ' data.
    Me.Initializers = New Dictionary(Of String, Object)

    If Not Me.Initialized Then
      Me.Initialize(context, Nothing)
    End If
  End Sub

#End Region

#Region "Properties"

  Public Property Initialized() As Boolean
    Get
      Return Me._Initialized
    End Get
    Set(ByVal value As Boolean)
      Me._Initialized = value
    End Set
  End Property

  Public Property Context() As TargetContext
    Get
      Return Me._Context
    End Get
    Set(ByVal value As TargetContext)
      Me._Context = value
    End Set
  End Property

  Public Property Initializers() As IDictionary(Of String, Object)
    Get
      Return Me._Initializers
    End Get
    Set(ByVal value As IDictionary(Of String, Object))
      Me._Initializers = value
    End Set
  End Property

  Public Property Editors() As Dictionary(Of String, List(Of Editor))
    Get
      Return Me._Editors
    End Get
    Set(ByVal value As Dictionary(Of String, List(Of Editor)))
      Me._Editors = value
    End Set
  End Property

  Public ReadOnly Property Errors() As List(Of ValidationViolation)
    Get
      Return Me._Errors
    End Get
  End Property

  ''' <summary>
  ''' Read live from the arbiter on each call, so it fails while Context is Nothing.
  ''' </summary>
  Public ReadOnly Property Output() As OutputCollection
    Get
      Return Me.Context.Arbiter.Output
    End Get
  End Property

#End Region

#Region "Methods"

  Private Sub Initialize(context As TargetContext, assembler As IEditorAssembler)

    ' Must come first, because GetEditors reads Me.Context.Editors.
    Me.Context = context
    Me.Editors = GetEditors()
    ' Overwrites the empty dictionary created in the constructor.
    Me.Initializers = context.FeatureSet.GetFeatureInitData()

    'Initialize state
    Me.Initialized = True

  End Sub

#End Region

  ''' <summary>
  ''' Maps each non-blank group id to its loaded editors in encounter order. Details with null,
  ''' empty or whitespace group ids are dropped. Example: ids "a", "", "a", "b" give "a" with the
  ''' first and third editors and "b" with the fourth.
  ''' </summary>
  Private Function GetEditors() As Dictionary(Of String, List(Of Editor))
    Dim dict As New Dictionary(Of String, List(Of Editor))
    For Each editorDetail As EditorDetails In Me.Context.Editors.GetLoaded()
      If Not String.IsNullOrWhiteSpace(editorDetail.GroupId) Then
        ' The list is created on the first detail of a group, so later details with that id append
        ' to it.
        If Not dict.ContainsKey(editorDetail.GroupId) Then dict.Add(editorDetail.GroupId, New List(Of Editor))
        dict(editorDetail.GroupId).Add(editorDetail.Editor)
      End If
    Next
    Return dict
  End Function

End Class
