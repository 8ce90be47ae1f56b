' Keeps a shared registry of named auto-values loaded from "autoValue" XML elements. Each entry is
' paired with a provider object that produces its runtime value. InitAutoValues must fill the
' registry before any lookup, because GetAutoValue, ToSet and GetAutoValues only read it. A
' comma-separated id list is checked through ToSet and then resolved through the set overload of
' GetAutoValues. GetValue on an entry hands off to its provider; CurrentUserProvider, for example,
' returns the logged-on user's name.
Imports System.Reflection
Imports System.Xml.Linq
Imports Sydatra.Core.Collections
Imports Sydatra.Core.Extensions
Imports Sydatra.Core.Security

Namespace Queries

    Public NotInheritable Class AutoValueInfo

        ''' <summary>
        ''' Shared across the process and keyed by each entry's Id; this class only adds entries and
        ''' never removes them.
        ''' </summary>
        Private Shared ReadOnly Items As New ListMap(Of String, AutoValueInfo)(Function(v As AutoValueInfo) v.Id)

#Region " Constructors "

        Private Sub New(e As XElement)
            Me._Id = e.@id
            ' With no name attribute, the id doubles as the display name.
            Me._Name = If(e.@name, e.@id)
            ' Operators stays Nothing when the ops attribute is absent, and HasOperators reports
            ' exactly that.
            If (e.@ops IsNot Nothing) Then
                Me._Operators = e.@ops.ToEnum(Of OperatorFlags)(True)
            End If
            Me.Provider = CreateProvider(e.@provider)
        End Sub

#End Region

#Region " Properties "

        Public ReadOnly Property Id As String

        Public ReadOnly Property Name As String

        Public ReadOnly Property Operators As OperatorFlags?

        Public ReadOnly Property HasOperators As Boolean
            Get
                Return Me.Operators.HasValue
            End Get
        End Property

        Private Property Provider As IAutoValueProvider

        Public Property Key As String

#End Region

#Region " Methods* "

        ''' <summary>
        ''' By default an unknown id throws KeyNotFoundException; with throwOnError set to False the
        ''' caller gets Nothing instead.
        ''' </summary>
        Public Shared Function GetAutoValue(id As String, Optional throwOnError As Boolean = True) As AutoValueInfo
            Dim info = Items.GetValue(id)
            If (info Is Nothing) AndAlso (throwOnError) Then
                Throw New KeyNotFoundException(String.Format("Auto Value '{0}' not found!", id))
            End If
            Return info
        End Function

        Public Shared Function GetAutoValues(csv As String) As IEnumerable(Of AutoValueInfo)
            Return GetAutoValues(ToSet(csv))
        End Function

        Public Function GetValue() As Object
            Return Me.Provider.GetValue()
        End Function

#End Region

#Region " Methods (internal) "

        Friend Shared Sub InitAutoValues(parent As XElement)
            For Each e As XElement In parent.Elements("autoValue")
                AutoValueInfo.Items.Add(New AutoValueInfo(e))
            Next
        End Sub

        ''' <summary>
        ''' The result follows registry order, not the set's order, and a Nothing set yields an
        ''' empty list.
        ''' </summary>
        Friend Shared Function GetAutoValues(idSet As ISet(Of String)) As IEnumerable(Of AutoValueInfo)
            Dim list As New List(Of AutoValueInfo)
            If (idSet IsNot Nothing) Then
                For Each info In AutoValueInfo.Items
                    If (idSet.Contains(info.Id)) Then list.Add(info)
                Next
            End If
            Return list
        End Function

        ''' <summary>
        ''' Every id goes through GetAutoValue with throwing on, so one unknown id aborts the whole
        ''' list. The set stores the registered Id, and repeated ids collapse into one entry.
        ''' </summary>
        Friend Shared Function ToSet(csv As String) As ISet(Of String)
            Dim ids As New HashSet(Of String)
            For Each id As String In csv.Splitter(New Char() {","c})
                Dim info = GetAutoValue(id)
                ids.Add(info.Id)
            Next
            Return ids
        End Function

#End Region

#Region " Helper Functions* "

        ''' <summary>
        ''' The provider attribute must name a loadable type with a parameterless constructor,
        ''' public or not. The instance is cast to IAutoValueProvider, so a type that does not
        ''' implement it fails here while the XML is being loaded.
        ''' </summary>
        Private Shared Function CreateProvider(provider As String) As IAutoValueProvider
            Return CType(System.Type.GetType(provider). _
                GetConstructor(BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic, Nothing, System.Type.EmptyTypes, Nothing). _
                Invoke(New Object() {}), IAutoValueProvider)
        End Function

#End Region

    End Class

    ''' <summary>
    ''' Gets the name of the currently logged on <see cref="CurrentUser">user</see>
    ''' </summary>
    ''' 
    Friend NotInheritable Class CurrentUserProvider
        Implements IAutoValueProvider

        Public Function GetValue() As Object Implements IAutoValueProvider.GetValue
            Return CurrentUser.GetName()
        End Function

    End Class

End Namespace
