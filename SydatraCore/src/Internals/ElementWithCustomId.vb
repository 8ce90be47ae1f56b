' Adds an optional, unique, user-facing CustomId to a named element. The setter is protected, so
' SetCustomId is the public way to change it; it checks presence and uniqueness before assigning.
' The shared Exists and Load look up rows by CustomId through CustomX.
Namespace Internals
   Public MustInherit Class ElementWithCustomId(Of T As ElementBase(Of T, IDT), IDT)
      Inherits ElementBase(Of T, IDT)

#Region " Fields "

      Private _customId As String

#End Region

#Region " Properties "

      <Auditable()>
      Public Overridable Property CustomId As String
         Get
            Return If(String.IsNullOrWhiteSpace(_customId), Nothing, _customId)
         End Get
         Protected Set(value As String)
            If String.IsNullOrWhiteSpace(value) Then _customId = Nothing Else _customId = value
         End Set
      End Property

      ''' <summary>
      ''' Override to return True when a subclass must always have a CustomId.
      ''' </summary>
      Public Overridable ReadOnly Property IsCustomIdRequired As Boolean
         Get
            Return False
         End Get
      End Property

#End Region

#Region " Constructors "

      Protected Sub New()
         MyBase.New
      End Sub

      Protected Sub New(name As String, Optional desc As String = Nothing)
         MyBase.New(name, desc)
      End Sub

#End Region

#Region " Methods "

      Public Shared Shadows Function Exists(customId As String) As Boolean
         Return CustomX.Exists(Of T)(customId)
      End Function

      ''' <summary>
      ''' Shadows the base Load by Id with a lookup by CustomId for the concrete type T.
      ''' </summary>
      Public Shared Shadows Function Load(customId As String) As T
         Return CustomX.Load(Of T)(customId)
      End Function

      ''' <summary>
      ''' Input is trimmed, and a blank value becomes Nothing. The existence check is skipped when
      ''' the value equals the current one ignoring case, so ' ab1 ' on an element holding 'AB1' is
      ''' stored as 'ab1' without a query. With safe set, failures return False instead of throwing.
      ''' </summary>
      Public Overridable Function SetCustomId(customId As String, Optional safe As Boolean = False) As Boolean
         If customId IsNot Nothing Then
            customId = customId.Trim
            If customId.Length = 0 Then customId = Nothing
         End If

         If customId Is Nothing Then
            If IsCustomIdRequired Then
               If safe Then Return False Else Throw New ArgumentException("A valid Custom ID is required!")
            End If
         ElseIf Not String.Equals(customId, Me.CustomId, StringComparison.OrdinalIgnoreCase) AndAlso Exists(customId) Then
            If safe Then Return False Else Throw New ArgumentException("A unique Custom ID is required!")
         End If

         Me.CustomId = customId
         Return True
      End Function

#End Region

   End Class
End Namespace
