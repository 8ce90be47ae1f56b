Imports Sydatra.Services.Collections
Imports System.Runtime.Serialization

Namespace Security

  ''' <summary>
  ''' Represents a request to delete settings.
  ''' </summary>
  <DataContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services")>
  Public NotInheritable Class DeleteSettingsRequest

    ''' <summary>
    ''' Represents whether the request has been confirmed.
    ''' </summary>
    <DataMember()>
    Public Property Confirmed As Boolean

    ''' <summary>
    ''' Represents the IDs of the setting records to be deleted.
    ''' </summary>
    <DataMember()>
    Public Property [TargetIDs] As New GuidCollection

    ''' <summary>
    ''' Initializes a new instance of the <see cref="DeleteSettingsRequest" /> class.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Initializes a new instance of the <see cref="DeleteSettingsRequest" /> class.
    ''' </summary>
    ''' <param name="targetIDs">An <see cref="IEnumerable(Of Guid)" /> of IDs representing the identifiers of the targets to be deleted.</param>
    ''' <param name="confirmed">A <see cref="Boolean">Boolean</see> indicating whether the request has been confirmed.</param>
    Public Sub New(ByVal targetIDs As IEnumerable(Of Guid), ByVal confirmed As Boolean)

      ' VB names are case-insensitive, so Me is what refers to the property here instead of the
      ' parameter of the same name.
      Me.Confirmed = confirmed

      ' TargetIDs already holds the empty collection from its initializer, so the IDs are appended
      ' into it rather than replacing it.
      Me.TargetIDs.AddRange(targetIDs)

    End Sub

  End Class

End Namespace
