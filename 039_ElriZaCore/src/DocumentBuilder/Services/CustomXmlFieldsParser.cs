/*
 * Turns a request's XML blocks, optionally base64-encoded, into typed lists held in a
 * CustomXmlFieldsCollections, then flattens those lists for callers. Parse and ParsePartial fill
 * the collection through DeserializeXml and GetRootAttributes, and then ParseLeapAskGroups builds
 * the ask groups from a root attribute of the asks XML. GetJsPaths, GetPathsWithDefaultFileId,
 * GetValueSources and GetFieldList only read a filled collection, so they belong after one of the
 * parse calls. The path helpers also read listLeapAskGroup, which only ParseLeapAskGroups sets.
 */
using Microsoft.Extensions.Logging;
using System;
using System.Collections.Generic;
using System.Linq;
using ElriZa.Content.Models;
using ElriZa.Content.Repository;
using ElriZa.Core.DTOs;
using ElriZa.Core.Models;
using ElriZa.Core.Services.Contracts;
using ElriZa.Utilities.Extensions;
using Newtonsoft.Json;

namespace DocumentBuilder.Services
{
	public class CustomXmlFieldsParser: ICustomXmlFieldsParser
	{
		private readonly ILogger<CustomXmlFieldsParser> _logger;

		public CustomXmlFieldsParser(ILogger<CustomXmlFieldsParser> logger)
		{
			_logger = logger;
		}

		public CustomXmlFieldsCollections Parse(ICustomXmlFields customXmlFieldsRequest, bool isBase64Encoded)
		{
			// The asks XML is decoded and read twice: once for its root attributes and once for
			// its entries.
			var fields = new CustomXmlFieldsCollections
			{
				LeapAsksRootAttributes = GetRootAttributes<LeapAsk>(customXmlFieldsRequest.LeapAsksXml, isBase64Encoded),
				listLeapAsk = DeserializeXml<LeapAsk>(customXmlFieldsRequest.LeapAsksXml, isBase64Encoded),
				listLeapFunction = DeserializeXml<LeapFunction>(customXmlFieldsRequest.LeapFunctionsXml, isBase64Encoded),
				listAlbeRel = DeserializeXml<AlbeRel>(customXmlFieldsRequest.AlbeRelsXml, isBase64Encoded),
				listLeapTableField = DeserializeXml<LeapTableField>(customXmlFieldsRequest.LeapTableFieldsXml, isBase64Encoded),
				listLeapConditionalField = DeserializeXml<LeapConditionalField>(customXmlFieldsRequest.LeapConditionalFieldsXml, isBase64Encoded),
				listLeapBookmarkField = DeserializeXml<LeapBookmarkField>(customXmlFieldsRequest.LeapBookmarkFieldsXml, isBase64Encoded)
			};

			// Only Parse drops asks and functions whose Id is null; ParsePartial keeps them.
			fields.listLeapAsk = fields.listLeapAsk.Where(a => a.Id != null).ToList();
			fields.listLeapFunction = fields.listLeapFunction.Where(a => a.Id != null).ToList();

			ParseLeapAskGroups(fields);

			return fields;
		}

		public CustomXmlFieldsCollections ParsePartial(string leapAskXml, string leapFunctionsXml, bool isBase64Encoded)
		{
			var fields = new CustomXmlFieldsCollections();
			fields.LeapAsksRootAttributes = GetRootAttributes<LeapAsk>(leapAskXml, isBase64Encoded);
			fields.listLeapAsk = DeserializeXml<LeapAsk>(leapAskXml, isBase64Encoded);
			fields.listLeapFunction = DeserializeXml<LeapFunction>(leapFunctionsXml, isBase64Encoded);
			// The lists with no XML input are set to empty lists, so the path and field helpers,
			// which enumerate every list, have something to iterate.
			fields.listAlbeRel = new List<AlbeRel>();
			fields.listLeapTableField = new List<LeapTableField>();
			fields.listLeapConditionalField = new List<LeapConditionalField>();
			fields.listLeapBookmarkField = new List<LeapBookmarkField>();

			ParseLeapAskGroups(fields);

			return fields;
		}

		/// <summary>
		/// The "groups" root attribute holds base64 text that decodes to a JSON array of groups.
		/// </summary>
		private void ParseLeapAskGroups(CustomXmlFieldsCollections fields)
		{
			try
			{
				if(fields.LeapAsksRootAttributes.ContainsKey("groups"))
				{
					var decoded = fields.LeapAsksRootAttributes["groups"].Base64Decode();

					// A decoded value that is empty or whitespace is skipped, so the list stays
					// null and is replaced by an empty one below.
					if (!string.IsNullOrWhiteSpace(decoded))
						fields.listLeapAskGroup = JsonConvert.DeserializeObject<List<LeapAskGroup>>(decoded);
				}

				// A missing attribute or a JSON "null" also ends here with an empty list.
				if(fields.listLeapAskGroup == null)
					fields.listLeapAskGroup = new List<LeapAskGroup>();
			}
			catch (Exception ex)
			{
				// A decoding or JSON failure becomes an ApplicationException whose message embeds
				// the full inner exception text.
				throw new ApplicationException($"Failed to deserialize custom xml of type {nameof(LeapAskGroup)}. Error: {ex}");
			}
		}

		/// <summary>
		/// Paths are appended list by list in a fixed order, and duplicates across sources are
		/// kept.
		/// </summary>
		public List<string> GetJsPaths(CustomXmlFieldsCollections fields)
		{
			var paths = new List<string>();
			paths.AddRange(GetJsPaths(fields.listLeapAsk));
			paths.AddRange(GetJsPaths(fields.listLeapFunction));
			paths.AddRange(GetJsPaths(fields.listAlbeRel));
			paths.AddRange(GetJsPaths(fields.listLeapTableField));
			paths.AddRange(GetJsPaths(fields.listLeapConditionalField));
			paths.AddRange(GetJsPaths(fields.listLeapAskGroup));
			paths.AddRange(GetJsPaths(fields.listLeapBookmarkField));
			return paths;
		}

		public List<PathWithDefaultFileId> GetPathsWithDefaultFileId(CustomXmlFieldsCollections fields)
		{
			var paths = new List<PathWithDefaultFileId>();
			paths.AddRange(GetPathsWithDefaultFileId(fields.listLeapAsk));
			paths.AddRange(GetPathsWithDefaultFileId(fields.listLeapFunction));
			paths.AddRange(GetPathsWithDefaultFileId(fields.listAlbeRel));
			paths.AddRange(GetPathsWithDefaultFileId(fields.listLeapTableField));
			paths.AddRange(GetPathsWithDefaultFileId(fields.listLeapConditionalField));
			paths.AddRange(GetPathsWithDefaultFileId(fields.listLeapAskGroup));
			paths.AddRange(GetPathsWithDefaultFileId(fields.listLeapBookmarkField));
			return paths;
		}

		/// <summary>
		/// Only asks and functions count as value sources, and the groups are left out.
		/// </summary>
		public List<IValueSource> GetValueSources(CustomXmlFieldsCollections fields)
		{
			_logger.LogDebug("Building list of ValueSources");
			var list = new List<IValueSource>();
			list.AddRange(fields.listLeapAsk);
			list.AddRange(fields.listLeapFunction);
			return list;
		}

		/// <summary>
		/// The four field kinds are joined in a fixed order; asks, functions and groups are not
		/// fields.
		/// </summary>
		public List<IField> GetFieldList(CustomXmlFieldsCollections fields)
		{
			_logger.LogDebug("Building list of fields");
			var list = new List<IField>();
			list.AddRange(fields.listAlbeRel);
			list.AddRange(fields.listLeapTableField);
			list.AddRange(fields.listLeapConditionalField);
			list.AddRange(fields.listLeapBookmarkField);
			return list;
		}

		/// <summary>
		/// Each type gets its own converter from XmlConverterFactory, and any exception is rethrown
		/// as an ApplicationException that names the type.
		/// </summary>
		private List<T> DeserializeXml<T>(string xml, bool isBase64Encoded)
		{
			try
			{
				_logger.LogDebug("Deserializing custom xml of type of " + typeof(T).Name);
				if (isBase64Encoded)
				{
					// The decoded text replaces the parameter, so the converter always receives
					// plain XML.
					xml = xml.Base64Decode();
				}
				return XmlConverterFactory.GetXmlConverter<T>().ToListOfModel(xml);
			}
			catch (Exception ex)
			{
				throw new ApplicationException($"Failed to deserialize custom xml of type {typeof(T).Name}. Error: {ex}");
			}
		}

		/// <summary>
		/// Exceptions here are not wrapped, unlike in DeserializeXml, so a bad asks payload can
		/// fail here first with the raw exception.
		/// </summary>
		private IDictionary<string, string> GetRootAttributes<T>(string xml, bool isBase64Encoded)
		{
			if(isBase64Encoded)
			{
				xml = xml.Base64Decode();
			}
			return XmlConverterFactory.GetXmlConverter<T>().GetRootAttributes(xml);
		}

		private IList<string> GetJsPaths<T>(IList<T> list)
			where T : IJsPathSource
		{
			// The paths of every source are flattened in list order, and a source with no paths
			// adds nothing.
			return list.SelectMany(source => source.GetJsPaths()).ToList();
		}

		private IList<PathWithDefaultFileId> GetPathsWithDefaultFileId<T>(IList<T> list)
			where T : IJsPathSource
		{
			// Only AlbeRel sources get a default file id, built as "TableId;FileOrder", for
			// example table 3 and order 2 give "3;2". Every other source type gets an empty
			// string, and each of its paths is listed once.
			return list.SelectMany(source => source.GetJsPaths().Select(output => new PathWithDefaultFileId(output, (source is AlbeRel field ? field.TableId + ";" + field.FileOrder : string.Empty)))).ToList();
		}
	}
}
