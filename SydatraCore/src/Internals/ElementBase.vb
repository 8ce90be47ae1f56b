' Base for named, described entities that are stamped and audited. Both text properties treat
' empty or whitespace-only strings as Nothing, when read and when written. They are audited as the
' parameters @name and @desc.
Namespace Internals
   Public MustInherit Class ElementBase(Of T As AuditInfoBase(Of T, IDT), IDT)
      Inherits AuditInfoBase(Of T, IDT)

#Region " Fields "

      Private _name As String
      Private _desc As String

#End Region

#Region " Properties "

      <Auditable("name")>
      Public Overridable Property Name As String
         Get
            Return If(String.IsNullOrWhiteSpace(_name), Nothing, _name)
         End Get
         Set(value As String)
            If String.IsNullOrWhiteSpace(value) Then _name = Nothing Else _name = value
         End Set
      End Property

      <Auditable("desc")>
      Public Overridable Property Description As String
         Get
            Return If(String.IsNullOrWhiteSpace(_desc), Nothing, _desc)
         End Get
         Set(value As String)
            If String.IsNullOrWhiteSpace(value) Then _desc = Nothing Else _desc = value
         End Set
      End Property

#End Region

#Region " Constructors "

      Protected Sub New()
         MyBase.New
      End Sub

      Protected Sub New(name As String, Optional desc As String = Nothing)
         MyBase.New
         ' Only Nothing is rejected here; a whitespace name passes this check and is then stored
         ' as Nothing by the setter.
         If name Is Nothing Then Throw New ArgumentNullException("name")
         Me.Name = name
         Me.Description = desc
      End Sub

#End Region

#Region " Methods "

      ''' <summary>
      ''' Example: a saved Product named Widget with Id 42 shows as "Product 'Widget' [42]", and an
      ''' unsaved one as "Product 'Widget' [transient]".
      ''' </summary>
      Public Overrides Function ToString() As String
         If IsTransient() Then
            Return String.Format("{0} '{1}' [transient]", GetType(T).Name, Name)
         Else
            Return String.Format("{0} '{1}' [{2}]", GetType(T).Name, Name, Id)
         End If
      End Function

#End Region

   End Class
End Namespace
