' Declares two-way AutoMapper maps between service DTOs and the hub's UI objects for personal
' views, search, recent items and reports, so data can be converted in either direction.
Imports AutoMapper
Imports Sydatra.Client
Imports LorroZa.Services.Canvas.Common
Imports LorroZa.Services.Reports
Imports LorroZa.Services.Search
Imports LorroZa.Services.Views.Personal
Imports LorroZa.Web.Hub.Modules.Reports
Imports LorroZa.Web.Hub.Modules.Search
Imports LorroZa.Web.Hub.Modules.Views
Imports LorroZa.Web.Shared.Modules.Framework
Imports LorroZa.Web.Shared.Modules.Profiles

Public Class MappingRegistrar
    Inherits Mapping

    Protected Overrides Sub Configure()
        Mapper.CreateMap(Of PersonalViewDTO, PersonalViewUIO).ReverseMap

        ' Result sets, single results and filters are mapped separately, because the nested result
        ' and filter lists depend on the element maps that follow.
        Mapper.CreateMap(Of SearchResultsDTO, SearchResultsUIO).ReverseMap
        Mapper.CreateMap(Of SearchResultDTO, SearchResultUIO).ReverseMap
        Mapper.CreateMap(Of SearchFilterDTO, SearchFilterUIO).ReverseMap

        ' Recent items map straight to and from ItemUIO.
        Mapper.CreateMap(Of ItemUIO, RecentItem).ReverseMap
        Mapper.CreateMap(Of Services.Reports.ReportDTO, ReportUIO).ReverseMap
        Mapper.CreateMap(Of ReportValueDTO, ReportValueUIO).ReverseMap
    End Sub
End Class
