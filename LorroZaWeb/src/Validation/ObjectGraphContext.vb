''' <summary>
''' The objects bound in the current request, by model name ("Prospect", "Prospect.Features[0]"),
''' so that validation can find a model's owner and a model's key.
''' </summary>
Public NotInheritable Class ObjectGraphContext
    ''' <summary>
    ''' The dictionary is kept in HttpContext.Current.Items under this key, so each request gets its
    ''' own set of entries and they are dropped when the request ends.
    ''' </summary>
    Private Const ITEMS_KEY As String = "ObjectGraphContext"

    Public Class Entry
        Public Sub New(key As String, instance As Object)
            Me.Key = key
            Me.Instance = instance
        End Sub

        Public ReadOnly Property Key As String
        Public ReadOnly Property Instance As Object
    End Class

    Private Sub New()
    End Sub

    Private Shared ReadOnly Property Entries As Dictionary(Of String, Entry)
        Get
            Dim items = HttpContext.Current.Items
            ' The dictionary is created on first use with case-insensitive keys, so "prospect" and
            ' "Prospect" name the same entry; this needs HttpContext.Current to be set.
            If Not items.Contains(ITEMS_KEY) Then items(ITEMS_KEY) = New Dictionary(Of String, Entry)(StringComparer.OrdinalIgnoreCase)
            Return CType(items(ITEMS_KEY), Dictionary(Of String, Entry))
        End Get
    End Property

    Public Shared Sub Add(key As String, instance As Object)
        ' A Nothing key is stored as an empty string, and adding an existing key replaces the
        ' earlier entry.
        Entries(If(key, String.Empty)) = New Entry(If(key, String.Empty), instance)
    End Sub

    Public Shared Function FindByKey(key As String) As Entry
        Dim found As Entry = Nothing
        Entries.TryGetValue(If(key, String.Empty), found)
        Return found
    End Function

    Public Shared Function FindByInstance(instance As Object) As Entry
        ' Matches by reference, not Equals, in a linear scan; if one instance was added under two
        ' keys, whichever entry the dictionary enumerates first is returned.
        Return Entries.Values.FirstOrDefault(Function(e) e.Instance Is instance)
    End Function

End Class
