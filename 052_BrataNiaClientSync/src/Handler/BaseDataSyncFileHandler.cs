/*
 * Reads a base-data sync file as a stream and, for each section it meets (User, Firm, Lists,
 * Layouts, Suburbs, StaffList, BranchList), hands the positioned reader to a matching handler.
 * That handler turns the section into a model object and stores it through one of six
 * repositories. Most handlers pull the whole section with ReadOuterXml, so the main loop never
 * sees that section's children; Layouts is instead walked node by node. The file's NotifyNordeDor
 * flag is passed to every save call except the user and layout saves and the signature update.
 */
using System;
using System.Xml;
using BrataNia.Common.Xml;
using BrataNia.Contracts.DataContracts;
using BrataNia.Client.Sync.Repositories;
using BrataNia.Client.Sync.Model;
using log4net;

namespace BrataNia.Client.Sync.Handler
{
	internal class BaseDataSyncFileHandler : SyncFileHandler
	{
		private readonly ILayoutRepository _layoutRepository;
		private readonly ICommonLeapDataRepository _commonDataRepository;
		private readonly INamedItemRepository _namedItemRepository;
		private readonly ISuburbRepository _suburbRepository;
		private readonly IStaffRepository _staffRepository;
		private readonly IStaffSignatureRepository _staffSignatureRepository;
		private readonly ILog _log;

		/// <summary>
		/// Passing all nulls makes every repository fall back to its default in the other
		/// constructor.
		/// </summary>
		public BaseDataSyncFileHandler() : this(null, null, null, null, null, null) { }

		public BaseDataSyncFileHandler(
				ICommonLeapDataRepository commonDataRepository,
				INamedItemRepository listRepository,
				ISuburbRepository suburbRepository,
				ILayoutRepository layoutRepository,
				IStaffRepository staffRepository,
				IStaffSignatureRepository staffSignatureRepository)
			: base(SyncDataType.BaseData)
		{
			// Each null argument is replaced by a default: five come from the repository factory,
			// and the signature repository is constructed directly. The listRepository parameter
			// feeds the named-item field.
			_commonDataRepository = commonDataRepository ?? RepositoryFactory.GetFactory().Create<ICommonLeapDataRepository>();
			_layoutRepository = layoutRepository ?? RepositoryFactory.GetFactory().Create<ILayoutRepository>();
			_suburbRepository = suburbRepository ?? RepositoryFactory.GetFactory().Create<ISuburbRepository>();
			_namedItemRepository = listRepository ?? RepositoryFactory.GetFactory().Create<INamedItemRepository>();
			_staffRepository = staffRepository ?? RepositoryFactory.GetFactory().Create<IStaffRepository>();
			_staffSignatureRepository = staffSignatureRepository ?? new SQLiteStaffRepository();

			_log = LogManager.GetLogger("BaseDataSyncFileHandler");
		}

		protected override void HandleSyncFile(SyncFile file)
		{
			using (XmlTextReader reader = new XmlTextReader(file.SyncFileName))
			{
				// With no resolver, the reader does not fetch external DTDs or entities that the
				// file refers to.
				reader.XmlResolver = null;
				while (reader.Read())
				{
					// An exception in one section is logged with the reader's current node name
					// and the loop goes on, so one bad section does not stop the remaining
					// sections from being stored.
					try
					{
						// Each check requires an element start node, so end tags with these names
						// are ignored. The checks are independent ifs, so after a handler moves
						// the reader, the later checks test the new current node.
						if ((reader.Name == "User") && (reader.NodeType == XmlNodeType.Element))
						{
							HandleUserInfo(reader);
						}

						if ((reader.Name == "Firm") && (reader.NodeType == XmlNodeType.Element))
						{
							HandleFirmInfo(reader, file.NotifyNordeDor);
						}

						if ((reader.Name == "Lists") && (reader.NodeType == XmlNodeType.Element))
						{
							HandleListInfo(reader, file.NotifyNordeDor);
						}

						if ((reader.Name == "Layouts") && (reader.NodeType == XmlNodeType.Element))
						{
							HandleLayoutInfo(reader);
						}

						if ((reader.Name == "Suburbs") && (reader.NodeType == XmlNodeType.Element))
						{
							HandleSuburbInfo(reader, file.NotifyNordeDor);
						}

						if ((reader.Name == "StaffList") && (reader.NodeType == XmlNodeType.Element))
						{
							HandleStaffInfo(reader, file.NotifyNordeDor);
						}

						if ((reader.Name == "BranchList") && (reader.NodeType == XmlNodeType.Element))
						{
							HandleBranchListInfo(reader, file.NotifyNordeDor);
						}
					}
					catch (Exception ex)
					{
						_log.Error("Error processing BaseData sync file xml element " + reader.Name, ex);
					}
				}
			}

			_log.Debug("base data OK");
		}

		private void HandleBranchListInfo(XmlReader reader, bool notifyNordeDor = true)
		{
			// ReadOuterXml returns the whole BranchList element as text and advances the reader
			// past it; the text is then parsed into an XElement for the model constructor.
			var branchListElement = System.Xml.Linq.XElement.Parse(reader.ReadOuterXml());

			var branchList = new BranchList(branchListElement);
			_commonDataRepository.SaveBranchList(branchList, notifyNordeDor);
		}

		private void HandleStaffInfo(XmlReader reader, bool notifyNordeDor = true)
		{
			var staffListElement = System.Xml.Linq.XElement.Parse(reader.ReadOuterXml());

			// The aggregate list starts from an empty Staffs element and gains one entry per Staff
			// child, built from the same XML that produced the saved Staff.
			var list = new StaffList(new System.Xml.Linq.XElement("Staffs"));
			foreach (var staffElement in staffListElement.FindMany("Staff"))
			{
				var staff = new Staff(staffElement);
				_staffRepository.Save(staff, notifyNordeDor);

				list.AddOrReplace(StaffListEntry.FromStaffXml(staffElement));
			}
			// The list is stored only after every individual staff record, and signatures are
			// refreshed last, after both.
			_staffRepository.SaveStaffList(list, notifyNordeDor);
			_staffSignatureRepository.UpdateStaffSignatures();
		}

		private void HandleUserInfo(XmlReader reader)
		{
			var userInfoElement = System.Xml.Linq.XElement.Parse(reader.ReadOuterXml());
			var userInfo = new UserInfo(userInfoElement);

			_commonDataRepository.SaveUser(userInfo);
		}

		private void HandleFirmInfo(XmlReader reader, bool notifyNordeDor = true)
		{
			var firmInfoElement = System.Xml.Linq.XElement.Parse(reader.ReadOuterXml());
			var firmInfo = new FirmInfo(firmInfoElement);

			_commonDataRepository.SaveFirmInfo(firmInfo, notifyNordeDor);
		}

		private void HandleListInfo(XmlReader reader, bool notifyNordeDor = true)
		{
			var listOptionsElement = System.Xml.Linq.XElement.Parse(reader.ReadOuterXml());
			var listOptions = new NamedItemList(listOptionsElement);

			_namedItemRepository.SaveNamedItemList(listOptions, notifyNordeDor);
		}

		private void HandleLayoutInfo(XmlReader reader)
		{
			// An empty Layouts element has no end tag, so the scan below would never meet the
			// Layouts end element; returning here leaves the reader on it for the main loop.
			if (reader.IsEmptyElement)
			{
				return;
			}

			// Steps off the Layouts start tag onto its first child.
			reader.Read();
			while (!reader.EOF)
			{
				// Stopping on the end tag instead of reading past it lets the main loop's next
				// Read carry on from there.
				if ((reader.Name == "Layouts") && (reader.NodeType == XmlNodeType.EndElement))
				{
					return;
				}

				if ((reader.Name == "Layout") && (reader.NodeType == XmlNodeType.Element))
				{
					// ReadOuterXml moves past this Layout and leaves the reader on the
					// following node.
					var layoutElement = System.Xml.Linq.XElement.Parse(reader.ReadOuterXml());

					var layout = new Layout(layoutElement);
					_layoutRepository.Save(layout);
					// Skips the Read below because ReadOuterXml already advanced the reader;
					// reading again would step over the node that follows the Layout.
					continue;
				}

				// Any other node (whitespace, comments, non-Layout elements) is passed one Read at
				// a time.
				reader.Read();
			}
		}

		private void HandleSuburbInfo(XmlReader reader, bool notifyNordeDor = true)
		{
			var suburbListElement = System.Xml.Linq.XElement.Parse(reader.ReadOuterXml());
			var list = new SuburbList(suburbListElement);

			_suburbRepository.SaveSuburbList(list, notifyNordeDor);
		}
	}
}
