/*
 * AutoMapper registrations that turn table list entries, table responses, field schemes and matter
 * type data into the program's table, field, matter type and precedent models. Each public
 * extension method adds its maps to an IMapperConfigurationExpression, so it must be called while
 * the mapper configuration is built, before a mapper is created from it. Three of the table
 * methods register the same string-to-JSchema conversion, so any one of them supplies it. Field
 * arrays reach JArray members through two nested converters, each of which builds a LocalAlbeRel
 * per field and serialises it. Both matter type methods first register the shared
 * MatterTypeState-to-State map.
 */
using AutoMapper;
using ElriZa.Services.Contracts;
using ElriZa.Services.Contracts.Models;
using ElriZa.Services.RenraRia;
using ElriZa.Services.Models;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using Newtonsoft.Json.Schema;
using System;
using System.Collections.Generic;

namespace ElriZa.Services.Utils
{
    public static class RenraRiaMappingUtil
    {
        /// <summary>
        /// Turns each FieldData into a LocalAlbeRel serialised as a JObject, keeping the source
        /// order. An empty source gives an empty JArray.
        /// </summary>
        public class FieldDataArrayToJArrayConverter : ITypeConverter<FieldData[], JArray>
        {
            /// <summary>
            /// The destination argument is never read; each call builds and returns a new JArray
            /// from the source alone.
            /// </summary>
            public JArray Convert(FieldData[] source, JArray destination, ResolutionContext context)
            {
                var destinationArray = new JArray();
                foreach (FieldData element in source)
                {
                    // FieldId becomes Id, while SaveTo and UseDefaultPersonInstance are fixed to
                    // an empty string and false. JObject.FromObject serialises with Json.NET's
                    // default serializer, so the JSON property names follow LocalAlbeRel's own
                    // serialisation settings.
                    var json = JObject.FromObject(
                        new LocalAlbeRel
                        {
                            Id = element.FieldId,
                            DocName = element.DocName,
                            Name = element.Name,
                            Hidden = element.IsHidden,
                            DataType = element.DataType,
                            SaveTo = string.Empty,
                            Type = element.Type,
                            UseDefaultPersonInstance = false
                        });
                    // Appending in loop order keeps each field at the same index it had in the
                    // source array.
                    destinationArray.Add(json);
                }
                return destinationArray;
            }
        }

        /// <summary>
        /// Maps a table list entry to RenraRiaTable. Destination members not named below, such as
        /// Id, are left to AutoMapper's same-name matching.
        /// </summary>
        public static void AddTableListItemSchemeToRenraRiaTableMapping(this IMapperConfigurationExpression mapperConfig)
        {
            // Null, empty or whitespace-only text maps to a null schema instead of reaching
            // JSchema.Parse, which would throw on it. Any other text that is not a valid schema
            // makes Parse throw, and the whole mapping call fails. The conversion applies to every
            // string-to-JSchema member in the configuration.
            mapperConfig
                .CreateMap<string, JSchema>()
                .ConvertUsing(source => string.IsNullOrWhiteSpace(source) ? null : JSchema.Parse(source));

            // The list entry carries no file order, table count or card ids, so these are set to 0
            // and empty strings; ClassName comes from JsName.
            mapperConfig
                .CreateMap<TableListItemScheme, RenraRiaTable>()
                .ForMember(
                    destinationMember => destinationMember.TableName,
                    options => options.MapFrom(source => source.Name))
                .ForMember(
                    destinationMember => destinationMember.FileOrder,
                    options => options.MapFrom(source => 0))
                .ForMember(
                    destinationMember => destinationMember.ClassName,
                    options => options.MapFrom(source => source.JsName))
                .ForMember(
                    destinationMember => destinationMember.TableCount,
                    options => options.MapFrom(source => 0))
                .ForMember(
                    destinationMember => destinationMember.ApiTable,
                    options => options.MapFrom(source => source.IsAPITable))
                .ForMember(
                    destinationMember => destinationMember.TableType,
                    options => options.MapFrom(source => source.IsBasedOnCard
                        ? ContentConstants.CardBasedTableType
                        : (source.IsAPITable ? "APITable" : (source.IsLegalRates ? "LegalRate" : "Standard"))))
                .ForMember(
                    destinationMember => destinationMember.MatterCardId,
                    options => options.MapFrom(source => string.Empty))
                .ForMember(
                    destinationMember => destinationMember.CardId,
                    options => options.MapFrom(source => string.Empty));
        }

        /// <summary>
        /// Maps a table content response to RenraRiaTable. Unlike the list entry map, Id comes from
        /// TableId, ClassName is always empty and TableType is not set here, so it falls to
        /// same-name matching.
        /// </summary>
        public static void AddTableContentToRenraRiaTableMapping(this IMapperConfigurationExpression mapperConfig)
        {
            // Field arrays become JSON objects shaped like LocalAlbeRel, so they can be stored
            // in a JArray property on the table.
            mapperConfig
                .CreateMap<FieldData[], JArray>()
                .ConvertUsing<FieldDataArrayToJArrayConverter>();

            // Same null-or-whitespace guard as the list entry map. It lets this method be used on
            // its own without the other table registrations.
            mapperConfig
                .CreateMap<string, JSchema>()
                .ConvertUsing(source => string.IsNullOrWhiteSpace(source) ? null : JSchema.Parse(source));

            // FileOrder and TableCount are always 0, and the card ids are always empty strings,
            // because the response does not supply them.
            mapperConfig
                .CreateMap<GetTableContentResponse, RenraRiaTable>()
                .ForMember(
                    destinationMember => destinationMember.TableName,
                    options => options.MapFrom(source => source.Name))
                .ForMember(
                    destinationMember => destinationMember.Id,
                    options => options.MapFrom(source => source.TableId))
                .ForMember(
                    destinationMember => destinationMember.FileOrder,
                    options => options.MapFrom(source => 0))
                .ForMember(
                    destinationMember => destinationMember.ClassName,
                    options => options.MapFrom(source => string.Empty))
                .ForMember(
                    destinationMember => destinationMember.TableCount,
                    options => options.MapFrom(source => 0))
                .ForMember(
                    destinationMember => destinationMember.ApiTable,
                    options => options.MapFrom(source => source.IsAPITable))
                .ForMember(
                    destinationMember => destinationMember.MatterCardId,
                    options => options.MapFrom(source => string.Empty))
                .ForMember(
                    destinationMember => destinationMember.CardId,
                    options => options.MapFrom(source => string.Empty));
        }

        /// <summary>
        /// Like the table content map, but it takes fields as FieldScheme arrays and reads Id
        /// directly from the response's Id.
        /// </summary>
        public static void AddTableWithFieldsDataToRenraRiaTableMapping(this IMapperConfigurationExpression mapperConfig)
        {
            // Any FieldScheme[] member that maps onto a JArray member goes through the converter
            // below.
            mapperConfig
                .CreateMap<FieldScheme[], JArray>()
                .ConvertUsing<FieldSchemeArrayToJArrayConverter>();

            mapperConfig
                .CreateMap<string, JSchema>()
                .ConvertUsing(source => string.IsNullOrWhiteSpace(source) ? null : JSchema.Parse(source));

            mapperConfig
                .CreateMap<GetTableWithFieldsDataResponse, RenraRiaTable>()
                .ForMember(destinationMember => destinationMember.TableName, options => options.MapFrom(source => source.Name))
                .ForMember(destinationMember => destinationMember.Id, options => options.MapFrom(source => source.Id))
                .ForMember(destinationMember => destinationMember.FileOrder, options => options.MapFrom(source => 0))
                .ForMember(destinationMember => destinationMember.ClassName, options => options.MapFrom(source => string.Empty))
                .ForMember(destinationMember => destinationMember.TableCount, options => options.MapFrom(source => 0))
                .ForMember(destinationMember => destinationMember.ApiTable, options => options.MapFrom(source => source.IsAPITable))
                .ForMember(destinationMember => destinationMember.MatterCardId, options => options.MapFrom(source => string.Empty))
                .ForMember(destinationMember => destinationMember.CardId, options => options.MapFrom(source => string.Empty));
        }

        /// <summary>
        /// Builds the same JSON shape as the FieldData converter, with Id taken from
        /// FieldScheme.Id. The LocalAlbeRel is built by hand, not through the
        /// FieldScheme-to-LocalAlbeRel map below, so PropertyName keeps its default here instead of
        /// receiving JsName.
        /// </summary>
        public class FieldSchemeArrayToJArrayConverter : ITypeConverter<FieldScheme[], JArray>
        {
            public JArray Convert(FieldScheme[] source, JArray destination, ResolutionContext context)
            {
                var destinationArray = new JArray();
                foreach (FieldScheme element in source)
                {
                    // SaveTo and UseDefaultPersonInstance are fixed to an empty string and false,
                    // whatever the scheme holds.
                    var json = JObject.FromObject(
                        new LocalAlbeRel
                        {
                            Id = element.Id,
                            DocName = element.DocName,
                            Name = element.Name,
                            Hidden = element.IsHidden,
                            DataType = element.DataType,
                            SaveTo = string.Empty,
                            Type = element.Type,
                            UseDefaultPersonInstance = false
                        });
                    // The output array has one JObject per scheme, in the same order, and an empty
                    // source gives an empty array.
                    destinationArray.Add(json);
                }
                return destinationArray;
            }
        }

        /// <summary>
        /// Only the two members whose names differ are configured: IsHidden feeds Hidden and JsName
        /// feeds PropertyName. Every other LocalAlbeRel member maps by matching name.
        /// </summary>
        public static void AddFieldSchemeToLeapLocalFieldMapping(this IMapperConfigurationExpression mapperConfig)
        {
            mapperConfig
                .CreateMap<FieldScheme, LocalAlbeRel>()
                .ForMember(
                    destinationMember => destinationMember.Hidden,
                    options => options.MapFrom(source => source.IsHidden))
                .ForMember(
                    destinationMember => destinationMember.PropertyName,
                    options => options.MapFrom(source => source.JsName));
        }

        /// <summary>
        /// Registers the state map first, so any MatterTypeState values in the source have a State
        /// map ready in the same configuration.
        /// </summary>
        public static void AddMatterTypeDataToMatterTypeInfoMapping(this IMapperConfigurationExpression mapperConfig)
        {
            mapperConfig.AddMatterTypeStateToStateMapping();

            // Region is always an empty string and Ancestors always a new empty list, because the
            // source data has neither.
            mapperConfig
                .CreateMap<MatterTypeData, MatterTypeInfo>()
                .ForMember(
                    destinationMember => destinationMember.Id,
                    options => options.MapFrom(source => source.Id))
                .ForMember(
                    destinationMember => destinationMember.Name,
                    options => options.MapFrom(source => source.Name))
                .ForMember(
                    destinationMember => destinationMember.Type,
                    options => options.MapFrom(source => source.Type))
                .ForMember(
                    destinationMember => destinationMember.Region,
                    options => options.MapFrom(source => string.Empty))
                .ForMember(
                    destinationMember => destinationMember.MatterCategoryId,
                    options => options.MapFrom(source => source.MatterCategoryId.ToString()))
                .ForMember(
                    destinationMember => destinationMember.Ancestors,
                    options => options.MapFrom(source => new List<Ancestor>()));
        }

        /// <summary>
        /// Maps matter type data to precedent info. Both precedent flags are forced to false and
        /// SortOrder to 0, whatever the source holds.
        /// </summary>
        public static void AddMatterTypeDataToSchemaPrecedentInfoMapping(this IMapperConfigurationExpression mapperConfig)
        {
            // This is the same state map registration the MatterTypeInfo method makes, so calling
            // both methods adds it twice.
            mapperConfig.AddMatterTypeStateToStateMapping();

            mapperConfig
                .CreateMap<MatterTypeData, SchemaPrecedentInfo>()
                .ForMember(
                    destinationMember => destinationMember.DeleteCode,
                    options => options.MapFrom(source => source.DeleteCode))
                .ForMember(
                    destinationMember => destinationMember.Id,
                    options => options.MapFrom(source => source.Id))
                .ForMember(
                    destinationMember => destinationMember.IsCustomPrecedent,
                    options => options.MapFrom(source => false))
                .ForMember(
                    destinationMember => destinationMember.IsFirmPrecedent,
                    options => options.MapFrom(source => false))
                .ForMember(
                    destinationMember => destinationMember.Name,
                    options => options.MapFrom(source => source.Name))
                .ForMember(
                    destinationMember => destinationMember.ParentId,
                    options => options.MapFrom(source => source.ParentId))
                .ForMember(
                    destinationMember => destinationMember.ShortcutId,
                    options => options.MapFrom(source => source.ShortcutId))
                .ForMember(
                    destinationMember => destinationMember.SortOrder,
                    options => options.MapFrom(source => 0))
                .ForMember(
                    destinationMember => destinationMember.Type,
                    options => options.MapFrom(source => source.Type));
        }

        /// <summary>
        /// Private helper shared by the two matter type registrations; it is only reached through
        /// them.
        /// </summary>
        private static void AddMatterTypeStateToStateMapping(this IMapperConfigurationExpression mapperConfig)
        {
            mapperConfig
                .CreateMap<MatterTypeState, State>()
                .ForMember(
                    destinationMember => destinationMember.Name,
                    options => options.MapFrom(source => source.Name))
                .ForMember(
                    destinationMember => destinationMember.Alias,
                    options => options.MapFrom(source => source.Alias != null && source.Alias.Count > 0 ? source.Alias : new Dictionary<string, string> { { source.Name, string.Empty } } ));
        }
    }
}
