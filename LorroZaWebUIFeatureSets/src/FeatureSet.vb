''' <summary>
''' Holds activated feature groups; GetFeatureList flattens them into a new list, group by group in
''' order, and the lookups and data collectors work on that list. GetFeatureInitData gives each
''' feature a fresh dictionary to fill and keys it by runtime type name, so two features of one type
''' make Dictionary.Add throw; result data uses a new GUID key per feature, so it cannot collide.
''' GetFeature matches the exact runtime type, not subclasses, or returns Nothing. DropFeature
''' removes the first reference-equal feature, looping over a copy of Groups so it can also remove
''' each visited group left empty.
''' </summary>
Public Class FeatureSet
    Implements IFeatureSet
#Region "Ctor"
    Public Sub New()
        _groups = New List(Of IFeatureGroup)
    End Sub
#End Region

#Region "Properites"
    Private _groups As List(Of IFeatureGroup) = Nothing
    Public ReadOnly Property Groups As IList(Of IFeatureGroup) Implements IFeatureSet.Groups
        Get
            Return _groups
        End Get
    End Property
    Public Property Controller As String
#End Region

#Region "Methods"
    Public Function GetFeatureInitData() As IDictionary(Of String, Object) Implements IFeatureSet.GetFeatureInitData
        Dim output As Dictionary(Of String, Object) = New Dictionary(Of String, Object)()
        Dim features As IList(Of IFeature) = GetFeatureList()

        For Each feature As IFeature In features
            Dim initData As Dictionary(Of String, Object) = New Dictionary(Of String, Object)()
            feature.SetInitializationData(initData)
            output.Add(feature.GetType.Name, initData)
        Next

        Return output
    End Function
    ''' <summary>
    ''' Enumerates a list of all <see cref="IFeature">Feature</see> 
    ''' objects within the working <see cref="IFeatureSet">FeatureSet</see>
    ''' </summary>
    Public Function GetFeatureList() As IList(Of IFeature) Implements IFeatureSet.GetFeatureList
        Dim result As List(Of IFeature) = New List(Of IFeature)()
        For Each group In Groups
            For Each Feature In group.Features
                result.Add(Feature)
            Next
        Next
        Return result
    End Function
    Public Function GetFeature(Of T)() As T Implements IFeatureSet.GetFeature
        Return GetFeature(GetType(T))
    End Function
    Public Function GetFeature(featureType As Type) As Object Implements IFeatureSet.GetFeature
        Dim result As Object = Nothing
        For Each feature In GetFeatureList()
            If feature.GetType.Equals(featureType) Then
                result = feature
                Exit For
            End If
        Next
        Return result
    End Function
    Public Sub DropFeature(value As IFeature) Implements IFeatureSet.DropFeature
        Dim dropped = False
        For Each group In Groups.ToList
            For Each feature In group.Features
                If ReferenceEquals(feature, value) Then
                    group.Features.Remove(value)
                    dropped = True
                    Exit For
                End If
            Next
            If group.Features.Count = 0 Then Groups.Remove(group)
            If dropped Then Exit For
        Next
    End Sub
    ''' <summary>
    ''' Enumerates a list of all <see cref="IFeature">Feature</see> 
    ''' objects within the working <see cref="IFeatureSet">FeatureSet</see> 
    ''' and collects the result data generated from each Feature
    ''' </summary>
    Private Function GetFeatureResultData() As IDictionary(Of String, Object)
        Dim result As New Dictionary(Of String, Object)
        Dim features = GetFeatureList()
        For Each feature In features
            result.Add(Guid.NewGuid.ToString, feature.GetResultData)
        Next
        Return result
    End Function
#End Region
End Class
