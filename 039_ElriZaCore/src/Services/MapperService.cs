/*
 * Wraps AutoMapper: the constructor builds a mapper from MappingProfile once per instance, and
 * Map<T> converts any object to T with it.
 */
using AutoMapper;
using ElriZa.Core.Mappings;

namespace ElriZa.Core.Services
{
    public class MapperService : IMapperService
    {
        private IMapper _mapper;

        public MapperService()
        {
            MapperConfiguration configuration = new MapperConfiguration(mc => mc.AddProfile(new MappingProfile()));
            _mapper = configuration.CreateMapper();
        }

        public T Map<T>(object request)
        {
            return _mapper.Map<T>(request);
        }
    }
}
