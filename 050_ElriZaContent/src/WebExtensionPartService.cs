/*
 * Manages Office web add-in task panes in a Word package and the custom XML part they depend on.
 * Removal walks the taskpanes part, resolves each pane's relationship to its web extension part
 * and compares the store reference id case-insensitively. It deletes matching parts during the
 * walk and detaches their pane elements only afterwards. Adding first ensures a custom XML part
 * with the LeapEvents root namespace exists, creates the taskpanes part and root if absent,
 * renumbers existing rows, then builds a new extension part and a pane that points to it by
 * relationship id. Property updates find the extension by the same store reference id.
 */
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Xml;
using System.Xml.Linq;
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Office2013.WebExtension;
using DocumentFormat.OpenXml.Office2013.WebExtentionPane;
using DocumentFormat.OpenXml.Packaging;

namespace ElriZa.Content
{
	public class WebExtensionPartService : IWebExtensionPartService
	{
		const string LeapEventsNamespace = "http://LeapEvents.com";
		const string LeapEventsDefaultContent = "<LeapEvents xmlns=\"http://LeapEvents.com\"></LeapEvents>";
		const string WebExtensionURI = "http://schemas.microsoft.com/office/webextensions/webextension/2010/11";
		const string RelationshipsURI = "http://schemas.openxmlformats.org/officeDocument/2006/relationships";
		const string TaskpaneURI = "http://schemas.microsoft.com/office/webextensions/taskpanes/2010/11";

		/// <summary>
		/// Removes every pane whose extension store reference id equals appId ignoring case,
		/// together with its extension part; panes with no part reference are left alone.
		/// </summary>
		public void RemoveWordApp(WordprocessingDocument document, string appId)
		{
			List<WebExtensionTaskpane> removeList = new List<WebExtensionTaskpane>();

			WebExTaskpanesPart webExtTaskPane = document.GetPartsOfType<WebExTaskpanesPart>().FirstOrDefault();

			if (webExtTaskPane != null)
			{
				foreach (WebExtensionTaskpane taskPane in webExtTaskPane.Taskpanes)
				{
					if (taskPane.WebExtensionPartReference != null)
					{
						var relationshipId = taskPane.WebExtensionPartReference.Id;
						var webextensionPart = (WebExtensionPart)webExtTaskPane.GetPartById(relationshipId);

						if (webextensionPart != null)
						{
							string referenceId = GetWordAppReferenceId(webextensionPart);
							if (appId.Equals(referenceId, System.StringComparison.OrdinalIgnoreCase))
							{
								removeList.Add(taskPane);
								webExtTaskPane.DeletePart(webextensionPart);
							}
						}
					}
				}

				// Pane elements are detached after the loop because removing them while
				// enumerating Taskpanes would change the collection being iterated.
				foreach (var ctn in removeList)
				{
					ctn.Remove();
				}
			}
		}

		/// <summary>
		/// Inverse selection: removes every referenced pane whose id is not in excludedWordApps, or
		/// all of them when the list is null; e.g. excluding ["a"] keeps a pane with id "A" and
		/// removes one with id "b".
		/// </summary>
		public void RemoveWordApps(WordprocessingDocument document, List<string> excludedWordApps = null)
		{
			List<WebExtensionTaskpane> removeList = new List<WebExtensionTaskpane>();

			WebExTaskpanesPart webExtTaskPane = document.GetPartsOfType<WebExTaskpanesPart>().FirstOrDefault();

			if (webExtTaskPane != null)
			{
				foreach (WebExtensionTaskpane taskPane in webExtTaskPane.Taskpanes)
				{
					if (taskPane.WebExtensionPartReference != null)
					{
						var relationshipId = taskPane.WebExtensionPartReference.Id;
						var webextensionPart = (WebExtensionPart)webExtTaskPane.GetPartById(relationshipId);

						if (webextensionPart != null)
						{
							string wordAppReferenceId = GetWordAppReferenceId(webextensionPart);
							if (excludedWordApps == null || !excludedWordApps.Any(s => s.Equals(wordAppReferenceId, System.StringComparison.OrdinalIgnoreCase)))
							{
								removeList.Add(taskPane);
								webExtTaskPane.DeletePart(webextensionPart);
							}
						}
					}
				}

				foreach (var ctn in removeList)
				{
					ctn.Remove();
				}
			}
		}

		/// <summary>
		/// Looks for a custom XML part whose root element namespace exactly equals
		/// customXmlPartNamespace (ordinal, case-sensitive); only when none matches is emptyContent
		/// written as a new part.
		/// </summary>
		public void EnsureCustomXmlPartExists(WordprocessingDocument document, string customXmlPartNamespace, XElement emptyContent)
		{
			bool docHaveSuchCustomXmlPart = false;
			//Ensure the Custom XML part exists other wise Word App Window never loads
			foreach (CustomXmlPart xmlPart in document.MainDocumentPart.CustomXmlParts)
			{
				using (Stream dataStream = xmlPart.GetStream(FileMode.Open, FileAccess.Read))
				using (XmlTextReader reader = new XmlTextReader(dataStream))
				{
					// DTDs are ignored and no resolver is set, so reading the part fetches nothing
					// external; MoveToContent then positions on the root element whose namespace
					// is compared.
					reader.DtdProcessing = DtdProcessing.Ignore;
					reader.XmlResolver = null;
					reader.MoveToContent();
					if (!reader.NamespaceURI.Equals(customXmlPartNamespace)) continue;
					docHaveSuchCustomXmlPart = true;
				}
			}

			if (!docHaveSuchCustomXmlPart)
			{
				CustomXmlPart workSheetCustomPart = document.MainDocumentPart.AddCustomXmlPart(CustomXmlPartType.CustomXml);
				using (Stream customXmlDataStream = GenerateStreamFromString(emptyContent.ToString(), null))
				{
					workSheetCustomPart.FeedData(customXmlDataStream);
				}
			}
		}

		/// <summary>
		/// Returns an open MemoryStream at position 0 holding the string in the given encoding,
		/// UTF-8 by default; the caller owns and disposes it. The writer is flushed but not
		/// disposed, since disposing it would close the returned stream.
		/// </summary>
		public static Stream GenerateStreamFromString(string @string, System.Text.Encoding encoding = null)
		{
			var stream = new MemoryStream();
			var writer = new StreamWriter(stream, encoding ?? System.Text.Encoding.UTF8);
			writer.Write(@string);
			writer.Flush();
			stream.Position = 0;
			return stream;
		}

		/// <summary>
		/// Adds a new pane on every call; no check is made for an existing pane with the same
		/// wordAppReferenceId.
		/// </summary>
		public void AddLEAPWordApp(WordprocessingDocument document, string wordAppReferenceId, string store = @"en-US", string storeType = @"OMEX")
		{
			var defaultLeapXContent = XElement.Parse(LeapEventsDefaultContent);
			EnsureCustomXmlPartExists(document, LeapEventsNamespace, defaultLeapXContent);

			if (document.WebExTaskpanesPart == null)
			{
				document.AddNewPart<WebExTaskpanesPart>();
			}

			if (document.WebExTaskpanesPart.Taskpanes == null)
			{
				Taskpanes taskpanes = new Taskpanes();
				taskpanes.AddNamespaceDeclaration("wetp", TaskpaneURI);
				document.WebExTaskpanesPart.Taskpanes = taskpanes;
			}

			// Existing panes are sorted by their numeric row attribute (each must have one that
			// int.Parse accepts) and renumbered to their zero-based position, e.g. rows 3 and 7
			// become 0 and 1. OrderBy is stable, so equal rows keep document order.
			var list = document.WebExTaskpanesPart.Taskpanes.Elements().OrderBy(tp => int.Parse(tp.GetAttribute("row", "").Value)).ToList();
			
			foreach (var tp in document.WebExTaskpanesPart.Taskpanes)
			{
				tp.SetAttribute(new OpenXmlAttribute("row", "", list.IndexOf(tp).ToString()));
			}
			

			// A fresh GUID in braces gives each added extension a distinct id.
			var webExtensionPart = new WebExtension()
			{
				Id = @"{" + System.Guid.NewGuid().ToString() + @"}"
			};
			webExtensionPart.AddNamespaceDeclaration("we", WebExtensionURI);

			DocumentFormat.OpenXml.Office2013.WebExtension.WebExtensionStoreReference webExtensionStoreReference = new DocumentFormat.OpenXml.Office2013.WebExtension.WebExtensionStoreReference()
			{
				Id = wordAppReferenceId,
				Version = string.Empty,
				Store = store,
				StoreType = storeType,
			};

			webExtensionPart.Append(webExtensionStoreReference);

			var referenceList = new WebExtensionReferenceList();

			webExtensionPart.Append(referenceList);

			var webExtensionStoreReference1 = new DocumentFormat.OpenXml.Office2013.WebExtension.WebExtensionStoreReference()
			{
				Id = wordAppReferenceId,
				Version = string.Empty,
				Store = wordAppReferenceId,
				StoreType = storeType,
			};

			referenceList.Append(webExtensionStoreReference1);

			var webExtensionPropertyBag = new WebExtensionPropertyBag();

			var webExtensionProperty = new WebExtensionProperty()
			{
				Name = @"Office.AutoShowTaskpaneWithDocument",
				Value = @"true"
			};

			webExtensionPropertyBag.Append(webExtensionProperty);

			webExtensionPart.Append(webExtensionPropertyBag);

			var bindingList = new WebExtensionBindingList();

			webExtensionPart.Append(bindingList);

			var snapshot = new Snapshot();
			snapshot.AddNamespaceDeclaration("r", RelationshipsURI);

			webExtensionPart.Append(snapshot);

			// The extension becomes a child part of the taskpanes part; the relationship id from
			// that part is what the pane reference stores and what the removal methods resolve.
			var webExTaskpanesPart = document.WebExTaskpanesPart.AddNewPart<WebExtensionPart>();
			webExTaskpanesPart.WebExtension = webExtensionPart;

			var relId = document.WebExTaskpanesPart.GetIdOfPart(webExTaskpanesPart);

			var taskpaneRef = new WebExtensionPartReference()
			{
				Id = relId
			};

			taskpaneRef.AddNamespaceDeclaration("r", RelationshipsURI);

			// Counted before the new pane is appended: after renumbering two existing panes to 0
			// and 1, the new pane gets row 3.
			var row = document.WebExTaskpanesPart.Taskpanes.Count() + 1;

			var taskPane = new WebExtensionTaskpane()
			{
				DockState = @"right",
				Visibility = true,
				Width = 400,
				Row = (uint)row
			};
			taskPane.Append(taskpaneRef);
			document.WebExTaskpanesPart.Taskpanes.Append(taskPane);
		}

		/// <summary>
		/// Returns true once the first extension with a matching store reference id is updated,
		/// false if there is no taskpanes part or no match. Each key is added to the property bag
		/// or has its value overwritten, e.g. {A:1} with existing A=0 leaves A=1.
		/// </summary>
		public bool AddWebExtensionProperties(WordprocessingDocument document, string wordAppReferenceId, Dictionary<string, string> keyValues)
		{
			var webExTaskpanesPart = document.GetPartsOfType<WebExTaskpanesPart>().FirstOrDefault();
			if (webExTaskpanesPart != null)
			{
				foreach (var wordExtensionPart in webExTaskpanesPart.WebExtensionParts)
				{
					bool match = GetWordAppReferenceId(wordExtensionPart).Equals(wordAppReferenceId, System.StringComparison.OrdinalIgnoreCase);
					if (match)
					{
						if (wordExtensionPart.WebExtension.WebExtensionPropertyBag == null)
						{
							wordExtensionPart.WebExtension.Append(new WebExtensionPropertyBag());
						}

						foreach (var kv in keyValues)
						{
							WebExtensionProperty taskPaneVisibility = (WebExtensionProperty)wordExtensionPart.WebExtension.WebExtensionPropertyBag.ChildElements.FirstOrDefault(a => (string)(a as WebExtensionProperty).Name == kv.Key);
							if (taskPaneVisibility == null)
							{
								taskPaneVisibility = new WebExtensionProperty()
								{
									Name = kv.Key,
									Value = kv.Value
								};
								wordExtensionPart.WebExtension.WebExtensionPropertyBag.Append(taskPaneVisibility);
							}
                            else
                            {
								taskPaneVisibility.Value = kv.Value;
							}
						}

						var relationshipId = webExTaskpanesPart.GetIdOfPart(wordExtensionPart);

						// Finds the pane that points to this extension by relationship id; when
						// found, its visibility attribute is set to 1 so the pane shows.
						var taskpaneElement = webExTaskpanesPart.Taskpanes.Where(t => ((DocumentFormat.OpenXml.Office2013.WebExtentionPane.WebExtensionTaskpane)t).WebExtensionPartReference.Id.ToString().Equals(relationshipId, System.StringComparison.OrdinalIgnoreCase)).FirstOrDefault();
						if (taskpaneElement == null)
						{
							return true;
						}


						taskpaneElement.SetAttribute(new OpenXmlAttribute("visibility", "", "1"));

						return true;
					}
				}
			}
			return false;
		}

		/// <summary>
		/// The Id of the extension's store reference is the key that every lookup in this class
		/// compares against.
		/// </summary>
		string GetWordAppReferenceId(WebExtensionPart wordExtensionPart)
		{
			return wordExtensionPart.WebExtension.WebExtensionStoreReference.Id.ToString();
		}
	}
}
