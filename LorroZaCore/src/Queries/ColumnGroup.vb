' Builds a group of query columns, nested groups and joins from an XML element, either on its own
' or as an overlay on a definition group. Both constructors fill the collections inherited from
' ColumnHierarchy and then set the read-only filter fields. Matches uses those fields to decide
' whether the group applies.
Imports Sydatra.Core.Extensions.StringExtensions

Namespace Queries
    Friend NotInheritable Class ColumnGroup
        Inherits ColumnHierarchy
        Friend Enum GroupType
            General
            Process
            Extension
            ListData
        End Enum

        ''' <summary>
        ''' Nothing means any depth matches; otherwise only that exact depth does.
        ''' </summary>
        Private ReadOnly IfDepth As Integer? = Nothing
        ''' <summary>
        ''' Defaults to True, so reference contexts are accepted unless the element sets ifRef to
        ''' false.
        ''' </summary>
        Private ReadOnly IfRef As Boolean = True
        Private ReadOnly IfType As String
        Private ReadOnly UnlessType As String

        Private _Id As String
        Private _Name As String
        Private _Type As GroupType = GroupType.General

        Friend ReadOnly Property Id As String
            Get
                Return _Id
            End Get
        End Property
        Friend ReadOnly Property Name As String
            Get
                Return _Name
            End Get
        End Property
        Friend ReadOnly Property Type As GroupType
            Get
                Return _Type
            End Get
        End Property

        Friend Sub New(ByVal e As XElement)
            MyBase.New()
            _Id = e.@id
            ' The display name falls back to the id when no name attribute is given.
            _Name = If(e.@name, Id)
            If Not (e.@type Is Nothing) Then _Type = e.@type.ToEnum(Of GroupType)(True)

            For Each col In e.<column>
                AddColumn(New QueryColumn(col))
            Next
            For Each grp In e.<group>
                AddGroup(New ColumnGroup(grp))
            Next
            For Each jn In e.<join>
                AddJoin(New QueryJoin(jn, Nothing))
            Next

            ' Integer.Parse and Boolean.Parse throw on text that is not a valid number or boolean,
            ' so a malformed attribute fails the whole construction.
            If Not (e.@ifDepth Is Nothing) Then IfDepth = Integer.Parse(e.@ifDepth)
            If Not (e.@ifRef Is Nothing) Then IfRef = Boolean.Parse(e.@ifRef)
            IfType = e.@<if>
            UnlessType = e.@unless
        End Sub
        ''' <summary>
        ''' Overlays e on def, and any attribute missing from e is taken from def. def must not be
        ''' Nothing, because both branches of the column step read it.
        ''' </summary>
        Friend Sub New(ByVal e As XElement, ByVal def As ColumnGroup)
            MyBase.New()
            _Id = e.@id
            If Not (e.@name Is Nothing) Then
                _Name = e.@name
            Else
                _Name = def.Name
            End If
            If Not (e.@type Is Nothing) Then
                _Type = e.@type.ToEnum(Of GroupType)(True)
            Else
                _Type = def.Type
            End If

            ' A child list in e replaces def's list whole. If e lists any column, def columns it
            ' does not name are left out. If it lists none, every def column is added as it is.
            If e.<column>.FirstOrDefault Is Nothing Then
                For Each c In def.Columns
                    AddColumn(c)
                Next
            Else
                For Each col In e.<column>
                    Dim cid = col.@id
                    ' An id found in def builds a column from both elements; an unknown id builds
                    ' a fresh column from the child element alone.
                    Dim c = def.Column(cid)
                    If c Is Nothing Then
                        AddColumn(New QueryColumn(col))
                    Else
                        AddColumn(New QueryColumn(col, c))
                    End If
                Next
            End If
            If e.<group>.FirstOrDefault Is Nothing Then
                For Each grp In def.Groups
                    AddGroup(grp)
                Next
            Else
                For Each grp In e.<group>
                    Dim gid = grp.@id
                    Dim g = def.Group(gid)
                    If g Is Nothing Then
                        AddGroup(New ColumnGroup(grp))
                    Else
                        AddGroup(New ColumnGroup(grp, g))
                    End If
                Next
            End If
            If e.<join>.FirstOrDefault Is Nothing Then
                For Each jn In def.Joins
                    AddJoin(jn)
                Next
            Else
                For Each jn In e.<join>
                    AddJoin(New QueryJoin(jn, def.Join(jn.@id)))
                Next
            End If

            If Not (e.@ifDepth Is Nothing) Then
                IfDepth = Integer.Parse(e.@ifDepth)
            Else
                IfDepth = def.IfDepth
            End If
            If Not (e.@ifRef Is Nothing) Then
                IfRef = Boolean.Parse(e.@ifRef)
            Else
                IfRef = def.IfRef
            End If
            IfType = If(e.@<if>, def.IfType)
            UnlessType = If(e.@unless, def.UnlessType)
        End Sub

        ''' <summary>
        ''' The checks run in order: a reference fails unless IfRef is set, and a set IfDepth must
        ''' equal depth. Then a non-empty UnlessType rejects only its own id and IfType is ignored;
        ''' otherwise a non-empty IfType accepts only its own id. With IfDepth 2 and UnlessType X,
        ''' (2, Y, False) is True, (2, X, False) is False and (1, Y, False) is False.
        ''' </summary>
        Friend Function Matches(ByVal depth As Integer, ByVal typeId As String, ByVal isRef As Boolean) As Boolean
            If isRef AndAlso Not IfRef Then Return False
            If Not (IfDepth Is Nothing) AndAlso IfDepth.Value <> depth Then Return False
            If Not String.IsNullOrEmpty(UnlessType) Then
                Return Not UnlessType.Equals(typeId)
            ElseIf Not String.IsNullOrEmpty(IfType) Then
                Return IfType.Equals(typeId)
            End If
            Return True
        End Function
    End Class
End Namespace
