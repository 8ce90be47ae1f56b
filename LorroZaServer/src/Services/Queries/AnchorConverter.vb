' Translates between the server's QueryAnchor and the AnchorDTO shape, either directly through the
' shared Convert overloads or through AutoMapper once Register has added the profile. Each
' direction lives in a private TypeConverter whose ConvertCore and shared Convert run the same
' routine, so AutoMapper and direct callers get identical results. DTO to anchor keeps only ids:
' one node per entity type group, plus the document type ids. Anchor to DTO reloads each id to
' fill in names and category, and drops ids that fail to load.
Imports AutoMapper

Imports LorroZa.Core
Imports LorroZa.Core.Files
Imports LorroZa.Core.Queries
Imports LorroZa.Services.Queries

Namespace Services.Queries

  Public NotInheritable Class AnchorConverter
    Inherits Profile

#Region " Create AutoMapper Profile "

    ''' <summary>
    ''' Private, so the only instance comes from Register, which hands it to AutoMapper.
    ''' </summary>
    Private Sub New()
      MyBase.New()
    End Sub

#End Region

#Region " Convert API "

    Public Shared Function Convert(ByVal src As QueryAnchor) As AnchorDTO
      Return ToAnchorDTO.Convert(src)
    End Function

    Public Shared Function Convert(ByVal src As AnchorDTO) As QueryAnchor
      Return ToQueryAnchor.Convert(src)
    End Function

#End Region

#Region " Configure Automapper "

    Friend Shared Sub Register()
      ' Both maps exist in Mapper only after this call, because they are created in Configure on
      ' this profile.
      Mapper.AddProfile(New AnchorConverter)
    End Sub

    Protected Overrides Sub Configure()

      CreateMap(Of AnchorDTO, QueryAnchor).ConvertUsing(New ToQueryAnchor)
      CreateMap(Of QueryAnchor, AnchorDTO).ConvertUsing(New ToAnchorDTO)

    End Sub

#End Region

#Region " Convert AnchorDTO to QueryAnchor "

    Private NotInheritable Class ToQueryAnchor
      Inherits TypeConverter(Of AnchorDTO, QueryAnchor)

      Protected Overrides Function ConvertCore(ByVal src As AnchorDTO) As QueryAnchor
        Return ToQueryAnchor.Convert(src)
      End Function

      Friend Shared Function Convert(ByVal src As AnchorDTO) As QueryAnchor

        Dim anc As New QueryAnchor
        ' A null DTO yields an empty anchor rather than an error.
        If src Is Nothing Then
          Return anc
        End If

        For Each egrp As EntityTypeGroupDTO In src.EntityTypes.Groups

          ' Group names are not carried over, because the node holds only entity type ids.
          Dim node As New QueryAnchor.Node
          For Each et As EntityTypeDTO In egrp.Types
            node.Add(et.Id)
          Next

          anc.Add(node)
        Next

        For Each ty As DocumentTypeDTO In src.DocumentTypes.Types
          anc.DocTypes.Add(ty.Id)
        Next

        Return anc

      End Function

    End Class

#End Region

#Region " Convert QueryAnchor to AnchorDTO "

    Private NotInheritable Class ToAnchorDTO
      Inherits TypeConverter(Of QueryAnchor, AnchorDTO)

      Protected Overrides Function ConvertCore(ByVal src As QueryAnchor) As AnchorDTO
        Return ToAnchorDTO.Convert(src)
      End Function

      Friend Shared Function Convert(ByVal src As QueryAnchor) As AnchorDTO

        Dim anc As New AnchorDTO
        If src Is Nothing Then
          Return anc
        End If

        For Each node As QueryAnchor.Node In src

          Dim egrp As New EntityTypeGroupDTO

          egrp.Name = node.Name

          For Each ent As Integer In node
            ' Ids that no longer load are skipped, so a group can come back with fewer types, or
            ' none, and is still added.
            Dim et As EntityType = EntityType.Load(ent)
            If et IsNot Nothing Then
              Dim etdto As New EntityTypeDTO
              etdto.Id = et.Id
              etdto.Name = et.Name
              egrp.Types.Add(etdto)
            End If

          Next

          anc.EntityTypes.Groups.Add(egrp)

        Next

        For Each typ As Integer In src.DocTypes

          ' As with entity types, document type ids that fail to load are left out of the result.
          Dim dty As DocumentType = DocumentType.Load(typ)
          If dty IsNot Nothing Then
            Dim dto As New DocumentTypeDTO
            dto.Id = dty.Id
            dto.Name = dty.Name
            dto.Category = dty.Category
            anc.DocumentTypes.Types.Add(dto)
          End If

        Next

        Return anc

      End Function

    End Class

#End Region

  End Class

End Namespace
