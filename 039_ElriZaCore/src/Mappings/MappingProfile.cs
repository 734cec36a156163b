/*
 * Registers the AutoMapper maps that turn the value service's request DTOs into a
 * DocumentBuilderContext, and single or batch build requests into BuildDocumentRequestDTO, all by
 * matching member names.
 */
using AutoMapper;
using ElriZa.Core.DTOs;
using ElriZa.Utilities.Extensions;
using System;


namespace ElriZa.Core.Mappings
{
    public class MappingProfile : Profile
    {
        public MappingProfile()
        {
           
            CreateMap<UpdateCustomXmlPartsPartialRequest,DocumentBuilderContext>();

            CreateMap<UpdateCustomXmlPartsRequest, DocumentBuilderContext>()
                    .ForMember(dest => dest.DocumentCreationDate, opt => opt.MapFrom(src => src.DocumentCreationDate.Truncate(TimeSpan.FromSeconds(1))));
            CreateMap<EvaluatePathRequest, DocumentBuilderContext>();
            CreateMap<EvaluatePathsRequest, DocumentBuilderContext>();
            CreateMap<CreateSessionRequest, DocumentBuilderContext>();
            CreateMap<BuildDocumentRequest, BuildDocumentRequestDTO>();
            CreateMap<BatchBuildDocumentItem, BuildDocumentRequestDTO>();
        }
    }
}
