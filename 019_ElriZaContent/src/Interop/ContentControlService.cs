/*
 * Creates Word content controls, binds them by XPath to custom XML parts in the document, and
 * gives each one a JSON tag and a title. The tag holds table id, field id, file order, XPath, type
 * and mapping, and later methods parse it back. Document fields (AlbeRel records) are written
 * through an EntityRepository over a WordDocumentDataStore before the control is bound. Table
 * fields are bound under their own namespace prefix and root element. Titles are built from table
 * name, file order and field name, and rename and delete both find controls by that title.
 */
using DocumentFormat.OpenXml;
using ElriZa.Content.Contracts.Models;
using ElriZa.Content.Interop;
using ElriZa.Content.Models;
using ElriZa.Content.Repository;
using Microsoft.Office.Core;
using Microsoft.Office.Interop.Word;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;
using A = DocumentFormat.OpenXml.Drawing;
using ContentControl = Microsoft.Office.Interop.Word.ContentControl;
using D = DocumentFormat.OpenXml.Drawing;
using DW = DocumentFormat.OpenXml.Drawing.Wordprocessing;
using F = DocumentFormat.OpenXml.Office2013.Word;
using IContentControlService = ElriZa.Content.Interop.IContentControlService;
using Wd = Microsoft.Office.Interop.Word;

namespace ElriZa.Content.Interop
{
	public class ContentControlService : IContentControlService
	{
		/// <summary>
		/// Namespace declaration passed to SetMapping for table-field XPaths; it binds the ns0
		/// prefix used in "/ns0:LEAPWordTableFields[1]/...".
		/// </summary>
		private const string TABLE_FIELDS_PREFIX = "xmlns:ns0='http://LEAPWordTableFields.com'";
		public const string DOCUMENT_FIELD_TYPE = "AlbeRel";
		public const string TABLE_FIELD_TYPE = "LEAPTableField";
		public const string TAG_TYPE = "type"; // "content-type": The tag contains the type of content e.g. "HTML","RTF","TextBox"
		public const string TAG_FIELD_NAME = "fieldName";
		private const string LEAPTABLEFIELD = "LEAPTableField";
		private const string ALBEREL = "AlbeRel";
		/// <summary>
		/// CreateContentControl uses this as the placeholder, so an unfilled bound control shows no
		/// visible text.
		/// </summary>
		public const string PLACEHOLDERTEXT = "\u200B";//"\u200B" zero-width space  character

		/// <summary>
		/// Namespace declaration for the document-fields part; only AddCheckboxContentControl uses
		/// it, with an XPath under "/ns0:AlbeRels[1]".
		/// </summary>
		private string DOCUMENT_FIELDS_PREFIX = "xmlns:ns0='http://TalveRexumentFields.com'";

		/// <summary>
		/// Adds a checkbox at the given range, or at the current selection when range is null, and
		/// maps it to the AlbeRel element whose Id attribute equals id in customPart. The seventh
		/// argument of createTagData is fieldName, so jsPath is stored in the tag under
		/// "fieldName".
		/// </summary>
		public ContentControl AddCheckboxContentControl(Document wordDocument, CustomXMLPart customPart, string id, string jsPath, string tableId, string fieldId, string fileOrder, string docTableName, string docFieldName, Range range = null)
		{
			ContentControl oContentControl = (range != null)
							? wordDocument.ContentControls.Add(WdContentControlType.wdContentControlCheckBox, range)
							: wordDocument.ContentControls.Add(WdContentControlType.wdContentControlCheckBox);

			string xpath = "/ns0:AlbeRels[1]/" + CustomXmlPartService.AlbeRelElementName(id) + "[@Id='" + id + "']"; // /ns0:AlbeRels[1]/AlbeRel-9d738eff-c913ab48-c813f7ae-b9d8ee66[@Id = '9d738eff-c913ab48-c813f7ae-b9d8ee66']/mapping[1]
			oContentControl.XMLMapping.SetMapping(xpath, DOCUMENT_FIELDS_PREFIX, customPart);

			// Set Content Control's Title
			oContentControl.Title = GetContentControlTitle(docTableName, docFieldName, fileOrder, jsPath);
			oContentControl.LockContentControl = false;
			oContentControl.LockContents = false;
			if (oContentControl.Type == WdContentControlType.wdContentControlText)
			{
				oContentControl.MultiLine = true;
			}
			// The tag is built after SetMapping so that XMLMapping.XPath holds the path Word just
			// accepted.
			oContentControl.Tag = createTagData(tableId, fieldId, fileOrder, id, oContentControl.XMLMapping.XPath, "AlbeRel", jsPath);
			// Add placeholder text
			oContentControl.SetPlaceholderText(null, null, " ");
			return oContentControl;
		}

		/// <summary>
		/// Checkbox takes priority over rich text; with neither flag set the control is plain text.
		/// A title "Matter.Name" with op IsEmpty becomes "IsEmpty(Matter.Name)".
		/// </summary>
		public ContentControl AddContentControl(Document wordDocument, AlbeRel field, string fileOrder, string title, Range range = null, bool isCheckbox = false, bool isRichText = false, string index = "")
		{
			var contentControlType = WdContentControlType.wdContentControlText;
			if (isCheckbox)
			{
				contentControlType = WdContentControlType.wdContentControlCheckBox;
			}
			else if (isRichText)
			{
				contentControlType = WdContentControlType.wdContentControlRichText;
			}
			title = AddOperationOnTitle(title, field.Op);
			var oContentControl = CreateContentControl(wordDocument, field.Id, title, field.MappingType, field.Mapping, range, contentControlType);
			// The flag is set from the direct parent control's tag only, and before
			// AddAlbeRelCustomXml, so the stored record carries it.
			if (oContentControl.ParentContentControl != null && oContentControl.ParentContentControl.Tag != null && oContentControl.ParentContentControl.Tag.StartsWith(XmlConverterFactory.LeapConditionalFieldsConfig.ElementName))
			{
				field.IsInConditionalField = true;
			}
			else { field.IsInConditionalField = false; }

			AddAlbeRelCustomXml(wordDocument, field);

			// Bind the ContentControl
			string xpath = "//AlbeRel-" + field.Id;//Xpath to get element in XMLMapping
			// "//AlbeRel-{Id}" finds the element at any depth, so the record must be saved by
			// AddAlbeRelCustomXml first.
			BindContentControl(wordDocument, oContentControl, xpath, XmlConverterFactory.AlbeRelsConfig.XmlNameSpace);

			// System fields get the long tag with table, field and file order. Other mapping types
			// get the short tag, which carries the optional index instead.
			if (field.MappingType == MappingType.SystemField)
			{
				oContentControl.Tag = createTagData(field.TableId, field.FieldId, fileOrder, field.Id, oContentControl.XMLMapping.XPath, DOCUMENT_FIELD_TYPE, mapping: field.Mapping, mappingType: field.MappingType, op: field.Op);
			}
			else
			{
				oContentControl.Tag = createTagData(field.Id, oContentControl.XMLMapping.XPath, DOCUMENT_FIELD_TYPE, field.Mapping, field.MappingType, index, field.Op);
			}

			// Places a collapsed selection one character past the control's end. A later Add
			// without a range then inserts at that point and not inside this control.
			Range newRange = oContentControl.Range.Duplicate;
			newRange.Start = oContentControl.Range.End + 1;
			newRange.End = oContentControl.Range.End + 1;
			newRange.Select();

			return oContentControl;
		}
		
		/// <summary>
		/// Returns null rather than an empty collection when no control has the title, and callers
		/// test for null.
		/// </summary>
		private ContentControls GetContentControlsByName(Document wordDocument, string name)
		{
			ContentControls ccs = wordDocument.SelectContentControlsByTitle(name);
			if (ccs.Count > 0)
			{
				return ccs;
			}
			return null;
		}

		/// <summary>
		/// Removes the stored record by id first. It then deletes every control titled name, and
		/// Delete(true) removes the control's contents as well.
		/// </summary>
		public void RemoveContentControl(Document wordDocument, string id, string name)
		{
			RemoveAlbeRelCustomXml(wordDocument, id);
			var ccs = GetContentControlsByName(wordDocument, name);
			if (ccs != null)
			{
				foreach (ContentControl c in ccs)
				{
					c.Delete(true);
				}
			}
		}
		// Renaming the Content control title without uniqueness-check.
		public bool UpdateContentControl(Document wordDocument, string id, string oldName, string newName)
		{
			// Every control titled oldName gets newName. The result is true when at least one was
			// found and false when none was.
			ContentControls ccs = GetContentControlsByName(wordDocument, oldName);
			if (ccs != null)
			{
				foreach (ContentControl c in ccs)
				{
					c.Title = newName;
				}
				return true;
			}
			return false;
		}

		/// <summary>
		/// Inserts at the current selection because CreateContentControl gets no range. The tag is
		/// built inline with displayType "hyperlink" and urlFieldId. Its "jsPath" key holds the
		/// mapping type name, and ReplaceReferences falls back to that key when "mappingType" is
		/// absent.
		/// </summary>
		public ContentControl AddHyperlinkContentControl(Document wordDocument, AlbeRel field, string fileOrder, string title, string urlFieldId)
		{
			// Add Content control
			var oContentControl = CreateContentControl(wordDocument, field.Id, title, field.MappingType, field.Mapping);
			if (oContentControl.ParentContentControl != null && oContentControl.ParentContentControl.Tag != null && oContentControl.ParentContentControl.Tag.StartsWith(XmlConverterFactory.LeapConditionalFieldsConfig.ElementName))
			{
				field.IsInConditionalField = true;
			}
			else { field.IsInConditionalField = false; }

			AddAlbeRelCustomXml(wordDocument, field);
			// Bind the ContentControl
			string xpath = "//AlbeRel-" + field.Id;//Xpath to get element in XMLMapping
			BindContentControl(wordDocument, oContentControl, xpath, XmlConverterFactory.AlbeRelsConfig.XmlNameSpace);

			// Add Tag for content control
			JObject json = new JObject();
			json.Add("tableId", field.TableId);
			json.Add("fieldId", field.FieldId);
			json.Add("fileOrder", fileOrder);
			json.Add("Id", field.Id);
			json.Add("xPath", oContentControl.XMLMapping.XPath);
			json.Add("type", ALBEREL);
			json.Add("jsPath", field.MappingType.ToString());
			json.Add("mapping", field.Mapping);
			json.Add("displayType", "hyperlink");
			json.Add("urlFieldId", urlFieldId);
			oContentControl.Tag = JsonConvert.SerializeObject(json);
			return oContentControl;
		}

		/// <summary>
		/// Creates a rich-text control with no XML mapping, using the caller's tag and placeholder
		/// text unchanged.
		/// </summary>
		public ContentControl AddUnboundContentControl(Document wordDocument, string title, string placeholderText, string tag)
		{
			var oContentControl = wordDocument.ContentControls.Add(WdContentControlType.wdContentControlRichText);
			oContentControl.Tag = tag;
			oContentControl.Title = title;
			oContentControl.LockContentControl = false;
			oContentControl.LockContents = false;
			// Add placeholder text
			oContentControl.SetPlaceholderText(null, null, placeholderText);
			return oContentControl;
		}

		/// <summary>
		/// Each call builds a new converter, data store and repository over the document, then
		/// saves the record through AlbeRelService.AddOrUpdate.
		/// </summary>
		public void AddAlbeRelCustomXml(Document wordDocument, AlbeRel albeRel)
		{
			var xmlConverter = XmlConverterFactory.GetXmlConverter<AlbeRel>();
			var dataStore = new WordDocumentDataStore(wordDocument);
			EntityRepository<AlbeRel, WordDocumentDataStore> albeRelRepository =
			new EntityRepository<AlbeRel, WordDocumentDataStore>(xmlConverter, dataStore);
			AlbeRelService albeRelService = new AlbeRelService(albeRelRepository);
			albeRelService.AddOrUpdate(albeRel);
		}

		/// <summary>
		/// Writes the table field straight through the repository, keyed by its Id, without a
		/// service layer.
		/// </summary>
		public void AddLeapTableFieldCustomXml(Document wordDocument, LeapTableField tableField)
		{
			IXmlConverter<LeapTableField> xmlConverter = XmlConverterFactory.GetXmlConverter<LeapTableField>();
			WordDocumentDataStore dataStore = new WordDocumentDataStore(wordDocument);
			EntityRepository<LeapTableField, WordDocumentDataStore> leapTableFieldRepository = new EntityRepository<LeapTableField, WordDocumentDataStore>(xmlConverter, dataStore);
			leapTableFieldRepository.AddOrUpdate(tableField, tableField.Id, -1);
		}

		/// <summary>
		/// Deletes only the stored AlbeRel record; the controls bound to it are left alone.
		/// </summary>
		public void RemoveAlbeRelCustomXml(Document wordDocument, string id)
		{
			var xmlConverter = XmlConverterFactory.GetXmlConverter<AlbeRel>();
			var dataStore = new WordDocumentDataStore(wordDocument);
			EntityRepository<AlbeRel, WordDocumentDataStore> albeRelRepository =
			new EntityRepository<AlbeRel, WordDocumentDataStore>(xmlConverter, dataStore);
			AlbeRelService albeRelService = new AlbeRelService(albeRelRepository);
			albeRelService.Remove(id);
		}

		/// <summary>
		/// Reads the AlbeRel record with this id from the document's custom XML through a fresh
		/// repository.
		/// </summary>
		public AlbeRel GetAlbeRel(Document wordDocument, string id)
		{
			var xmlConverter = XmlConverterFactory.GetXmlConverter<AlbeRel>();
			var dataStore = new WordDocumentDataStore(wordDocument);
			EntityRepository<AlbeRel, WordDocumentDataStore> albeRelRepository =
					new EntityRepository<AlbeRel, WordDocumentDataStore>(xmlConverter, dataStore);
			return albeRelRepository.Get(id);
		}

		/// <summary>
		/// Reads the table field with this id through a fresh repository over the document.
		/// </summary>
		public LeapTableField GetTableField(Document wordDocument, string id)
		{
			IXmlConverter<LeapTableField> xmlConverter = XmlConverterFactory.GetXmlConverter<LeapTableField>();
			WordDocumentDataStore dataStore = new WordDocumentDataStore(wordDocument);
			EntityRepository<LeapTableField, WordDocumentDataStore> leapTableFieldRepository = new EntityRepository<LeapTableField, WordDocumentDataStore>(xmlConverter, dataStore);
			return leapTableFieldRepository.Get(id);
		}

		/// <summary>
		/// Takes the same path as AddAlbeRelCustomXml, so it inserts the record when no record with
		/// that id exists yet.
		/// </summary>
		public void UpdateAlbeRelCustomXml(Document wordDocument, AlbeRel albeRel)
		{
			var xmlConverter = XmlConverterFactory.GetXmlConverter<AlbeRel>();
			var dataStore = new WordDocumentDataStore(wordDocument);
			EntityRepository<AlbeRel, WordDocumentDataStore> albeRelRepository = new EntityRepository<AlbeRel, WordDocumentDataStore>(xmlConverter, dataStore);
			AlbeRelService albeRelService = new AlbeRelService(albeRelRepository);
			albeRelService.AddOrUpdate(albeRel);
		}

		/// <summary>
		/// Shared creation step: adds the control at range or at the selection, unlocks it, and
		/// turns on MultiLine for plain text. The zero-width placeholder is set last.
		/// </summary>
		private ContentControl CreateContentControl(Document wordDocument, string fieldId, string contentControlTitle, MappingType mappingType, string mapping, Range range = null, WdContentControlType contentControlType = WdContentControlType.wdContentControlText)
		{
			ContentControl oContentControl = (range != null)
							? wordDocument.ContentControls.Add(contentControlType, range)
							: wordDocument.ContentControls.Add(contentControlType);

			// Set Content Control's Title
			oContentControl.Title = contentControlTitle;
			oContentControl.LockContentControl = false;
			oContentControl.LockContents = false;

			if (contentControlType == WdContentControlType.wdContentControlText)
			{
				oContentControl.MultiLine = true;
			}

			// Add placeholder text
			oContentControl.SetPlaceholderText(null, null, PLACEHOLDERTEXT);
			return oContentControl;
		}

		/// <summary>
		/// Looks up the custom part that uses xmlNamespace and maps the control to xpath under the
		/// ns0 prefix. A second SetMapping with the same arguments runs only when the first left
		/// the control unmapped.
		/// </summary>
		public void BindContentControl(Document wordDocument, ContentControl oContentControl, string xpath, string xmlNamespace)
		{
			CustomXmlPartService xmlPartService = new CustomXmlPartService();
			CustomXMLPart controllerPart = xmlPartService.GetDocumentCustomPart(wordDocument, xmlNamespace);

			oContentControl.XMLMapping.SetMapping(xpath, "xmlns:ns0='" + xmlNamespace + "'", controllerPart);

			if (!oContentControl.XMLMapping.IsMapped)
			{
				oContentControl.XMLMapping.SetMapping(xpath, "xmlns:ns0='" + xmlNamespace + "'", controllerPart);
			}

		}

		/// <summary>
		/// True only for if-then controls whose data type holds "text", "date", "object" or
		/// "boolean" in any case, or is empty. For example "DateTime" gives true and "Number" gives
		/// false.
		/// </summary>
		private bool ShouldEncloseInQuotes(bool isIfThenControl, string ifThenDataType)
		{
			return isIfThenControl && (ifThenDataType.ToLower().Contains("text")
				|| ifThenDataType.ToLower().Contains("date")
				|| ifThenDataType.ToLower().Contains("object")
				|| ifThenDataType.ToLower().Contains("boolean")
				|| ifThenDataType == string.Empty);
		}

		/// <summary>
		/// With either name empty the title is jsPath. ("Matter", "Name", "2") gives
		/// "Matter2.Name", and file order "1" gives "Matter.Name".
		/// </summary>
		public string GetContentControlTitle(string docTableName, string docFieldName, string fileOrder, string jsPath, LeapValueOps op = LeapValueOps.None)
		{
			var cctTitle = string.Empty;
			if (string.IsNullOrEmpty(docTableName) || string.IsNullOrEmpty(docFieldName))
			{
				cctTitle = jsPath;
			}
			else if (fileOrder != "1")
			{
				cctTitle = docTableName + fileOrder + "." + docFieldName;
			}
			else
			{
				cctTitle = docTableName + "." + docFieldName;
			}
			return cctTitle;
		}

		private string AddOperationOnTitle(string title, LeapValueOps op)
		{
			switch (op)
			{
				case LeapValueOps.IsEmpty:
					return "IsEmpty(" + title + ")";
				case LeapValueOps.IsNotEmpty:
					return "IsNotEmpty(" + title + ")";
				default:
					return title;
			}
		}

		/// <summary>
		/// Takes the text after the last dot and trims ')', so "IsEmpty(Matter.Name)" yields
		/// "Name". A title with no dot, or ending in a dot, gives an empty field name, so the new
		/// title falls back to jsPath. The IsEmpty/IsNotEmpty wrapper is not reapplied.
		/// </summary>
		private string GetNewContentControlTitle(string newDocTableName, string fileOrder, string currentTitle, string jsPath)
		{
			var docFieldName = string.Empty;
			var lastIndex = currentTitle.LastIndexOf(".");
			if (lastIndex != -1 && lastIndex < currentTitle.Length - 1)
			{
				docFieldName = currentTitle.Substring(lastIndex + 1).Trim(')');
			}
			return GetContentControlTitle(newDocTableName, docFieldName, fileOrder, jsPath);
		}

		/// <summary>
		/// Adds the control at the given range, then passes it to
		/// SetTableFieldContentControlProperties for binding and tagging.
		/// </summary>
		public ContentControl AddContentControlTableFill(Document wordDocument, CustomXMLPart customPart, WdContentControlType controlType, string id, string mapping, string tableId, string fieldId, Range range, string xmlMapping, string title, string fieldName, string fieldType, MappingType mappingType)
		{
			ContentControl contentControl = wordDocument.ContentControls.Add(controlType, range);
			SetTableFieldContentControlProperties(contentControl, customPart, id, mapping, tableId, fieldId, xmlMapping, title, fieldName, fieldType, mappingType);
			return contentControl;
		}

		public void SetTableFieldContentControlProperties(ContentControl contentControl, CustomXMLPart customPart, string id, string mapping, string tableId, string fieldId, string xmlMapping, string title, string fieldName, string fieldType, MappingType mappingType)
		{
			// Path is the table-fields root, then the element named from id, then the caller's
			// xmlMapping suffix, which must start with "/" or a predicate to form a valid path.
			string xpath = $"/ns0:LEAPWordTableFields[1]/" + CustomXmlPartService.LeapTableElementName(id) + xmlMapping;
			contentControl.XMLMapping.SetMapping(xpath, TABLE_FIELDS_PREFIX, customPart);

			contentControl.Title = title;
			JObject json = new JObject();
			json.Add("tableId", tableId);
			json.Add("fieldId", fieldId);
			// Table fields carry an empty file order in their tag.
			json.Add("fileOrder", string.Empty);
			json.Add("Id", id);
			json.Add("xPath", contentControl.XMLMapping.XPath);
			json.Add("type", LEAPTABLEFIELD);
			json.Add("mapping", mapping);
			json.Add("mappingType", mappingType.ToString());
			if (fieldName != string.Empty)
			{
				json.Add(TAG_FIELD_NAME, fieldName);
			}
			if (fieldType != string.Empty)
			{
				json.Add("fieldType", fieldType);
			}
			contentControl.Tag = JsonConvert.SerializeObject(json);
			// Every type except repeating sections gets MultiLine.
			if (contentControl.Type != WdContentControlType.wdContentControlRepeatingSection)
			{
				contentControl.MultiLine = true;
			}
			contentControl.SetPlaceholderText(null, null, " ");
		}

		/// <summary>
		/// With no static display text, the control shows the value at the display-text XPath.
		/// Otherwise it is bound to the URL XPath, and the static text is kept only in the tag. The
		/// tag's "xPath" always holds the URL path.
		/// </summary>
		public ContentControl AddHyperlinkContentControlTableFill(Document wordDocument, CustomXMLPart customPart, string id, string jsPath, string tableId, Range range, string urlFieldXmlMapping, string title, string urlFieldName, string staticDisplayText, string displayTextXmlMapping)
		{
			ContentControl contentControl = wordDocument.ContentControls.Add(WdContentControlType.wdContentControlText, range);
			string xpath = $"/ns0:LEAPWordTableFields[1]/" + CustomXmlPartService.LeapTableElementName(id);
			string urlfieldXpath = xpath + urlFieldXmlMapping;

			JObject json = new JObject();
			json.Add("tableId", tableId);
			json.Add("fieldId", string.Empty);
			json.Add("fileOrder", string.Empty);
			json.Add("Id", id);
			json.Add("xPath", urlfieldXpath);
			json.Add("type", LEAPTABLEFIELD);
			json.Add("mapping", jsPath);
			json.Add("displayType", "hyperlink");
			json.Add("displayText", staticDisplayText);
			json.Add(TAG_FIELD_NAME, urlFieldName);

			if (string.IsNullOrEmpty(staticDisplayText))
			{
				string displayTextXpath = xpath + displayTextXmlMapping;
				contentControl.XMLMapping.SetMapping(displayTextXpath, TABLE_FIELDS_PREFIX, customPart);
				json.Add("displayTextXpath", displayTextXpath);
			}
			else
			{
				contentControl.XMLMapping.SetMapping(urlfieldXpath, TABLE_FIELDS_PREFIX, customPart);
				json.Add("displayTextXpath", string.Empty);
			}

			// Prefixes "hyperlink " to the title.
			contentControl.Title = "hyperlink " + title;
			contentControl.Tag = JsonConvert.SerializeObject(json);
			contentControl.MultiLine = true;
			contentControl.SetPlaceholderText(null, null, " ");
			return contentControl;
		}

		/// <summary>
		/// Builds the long tag. "fieldName", "fieldType" and "mapping" are left out when empty, and
		/// "op" is left out when None.
		/// </summary>
		private string createTagData(string tableId, string fieldId, string fileOrder, string id, string xPath, string type, string fieldName = "", string fieldType = "", string mapping = "", MappingType mappingType = MappingType.SystemField, LeapValueOps op = LeapValueOps.None)
		{
			JObject json = new JObject();
			json.Add("tableId", tableId);
			json.Add("fieldId", fieldId);
			json.Add("fileOrder", fileOrder);
			json.Add("Id", id);
			json.Add("xPath", xPath);
			json.Add("type", type);
			json.Add("mappingType", mappingType.ToString());
			if (fieldName != string.Empty)
			{
				json.Add(TAG_FIELD_NAME, fieldName);
			}
			if (fieldType != string.Empty)
			{
				json.Add("fieldType", fieldType);
			}
			if (mapping != string.Empty)
			{
				json.Add("mapping", mapping);
			}
			if (op != LeapValueOps.None)
			{
				json.Add("op", op.ToString());
			}
			return JsonConvert.SerializeObject(json);
		}


		/// <summary>
		/// Builds the short tag. A non-blank index is stored as a number; "3" gives 3, and text
		/// that does not parse gives 0 because TryParse overwrites ind on failure.
		/// </summary>
		private string createTagData(string id, string xPath, string type, string mapping, MappingType mappingType, string index = "", LeapValueOps op = LeapValueOps.None)
		{
			JObject json = new JObject();
			json.Add("Id", id);
			json.Add("xPath", xPath);
			json.Add("mapping", mapping);
			json.Add("mappingType", mappingType.ToString());
			json.Add("type", type);
			if (!string.IsNullOrWhiteSpace(index))
			{
				int ind = 1;
				int.TryParse(index, out ind);
				json.Add("index", ind);
			}
			if (op != LeapValueOps.None)
			{
				json.Add("op", op.ToString());
			}
			return JsonConvert.SerializeObject(json);
		}

		/// <summary>
		/// Goes through every plain-text control that has a tag and rewrites those whose tag
		/// matches oldTableId and oldFileOrder. They get the new table id, file order and title,
		/// and the jsPath looked up by fieldId. A tag that is not JSON, a fieldId missing from
		/// dictJSPaths, or a missing key throws inside the try and skips that control.
		/// </summary>
		public void ReplaceReferences(Document wordDocument, string oldTableId, string oldFileOrder, string newTableId, string newDocTableName, string newFileOrder, Dictionary<string, string> dictJSPaths)
		{
			foreach (ContentControl cc in ContentControlUtils.GetAllContentControls(wordDocument))
			{
				if (cc.Type == WdContentControlType.wdContentControlText && cc.Tag != null)
				{
					try
					{
						JObject json = JObject.Parse(cc.Tag);
						if (json != null)
						{
							var encTableId = json.GetValue("tableId");
							var encFileOrder = json.GetValue("fileOrder");
							if (encTableId?.ToString() == oldTableId)
							{
								if (encFileOrder?.ToString() == oldFileOrder)
								{
									var fieldId = json.GetValue("fieldId");
									var jsPath = dictJSPaths[fieldId.ToString()];
									var value = json.GetValue("Id");
									var xPath = json.GetValue("xPath");
									var type = json.GetValue("type");
									var op = json.GetValue("op");
									// Older tags from AddHyperlinkContentControl keep the mapping
									// type under "jsPath". If both keys are missing, jsPathType is
									// null, and the ToString below throws and skips the control.
									var jsPathType = json.GetValue("mappingType");//backward compatibility step
									if(jsPathType == null)
									{
										jsPathType = json.GetValue("jsPath");
									}
									#pragma warning disable IDE0018 // Inline variable declaration
									 MappingType mappingType = MappingType.ManualDraftField;
									#pragma warning restore IDE0018 // Inline variable declaration
									// On a parse failure TryParse sets mappingType to the enum's
									// default value, whatever it held before.
									Enum.TryParse(jsPathType.ToString(), out mappingType);
									#pragma warning disable IDE0018 // Inline variable declaration
									LeapValueOps eOp = LeapValueOps.None;
									#pragma warning restore IDE0018 // Inline variable declaration
									if (op != null)
									{
										Enum.TryParse(op.ToString(), out eOp);
									}
									cc.Title = GetNewContentControlTitle(newDocTableName, newFileOrder, cc.Title, jsPath);
									// The looked-up jsPath is written both as fieldName and as
									// mapping. The tag is rebuilt in the long form even when it
									// started in the short form.
									cc.Tag = createTagData(newTableId, fieldId.ToString(), newFileOrder, value.ToString(), xPath.ToString(), type.ToString(), jsPath, "", jsPath, mappingType, eOp);
								}
							}
						}
					}
					catch
					{
					}
				}
			}
		}

		/// <summary>
		/// True only when the tag's "type" value is exactly "LEAPTableField". A null or unparseable
		/// tag gives false.
		/// </summary>
		public bool IsContentControlInTableField(ContentControl c)
		{
			//is table field
			try
			{
				if (GetValueFromTag(c, TAG_TYPE) == LEAPTABLEFIELD)
				{
					return true;
				}
			}
			catch
			{
			}

			return false;
		}

		public string GetFieldName(ContentControl c)
		{
			return GetValueFromTag(c, TAG_FIELD_NAME);
		}

		/// <summary>
		/// Parses the tag and returns the named property's value as a string. A null tag gives an
		/// empty string. Text that is not JSON, or a missing key, throws inside the try, is
		/// swallowed, and also gives an empty string. A duplicate key makes SingleOrDefault throw,
		/// with the same result.
		/// </summary>
		private string GetValueFromTag(ContentControl c, string tagFieldName)
		{
			try
			{
				if (c.Tag != null)
				{
					JObject asT = JObject.Parse(c.Tag);
					var value = asT.Properties().SingleOrDefault(p => p.Name == tagFieldName);
					if (value.Value != null)
					{
						return value.Value.ToString();
					}
				}
			}
			catch { }
			return string.Empty;
		}
	}
}
