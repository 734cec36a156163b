/*
 * Writes shared admin, search and precedent data to fixed XML file names in the current context's
 * storage folders, and reads firm and branch data back. Several save methods take a notifyNordeDor
 * flag. When the save call returns true and the flag is set, a FileChange message naming the
 * written file is enqueued on the communicator resolved in the constructor. SaveBranch loads
 * BranchList.xml, updates it and saves it through the same notification path but with no flag. The
 * search files and the user file are saved without any notification.
 */
using System;
using System.Collections.Generic;
using System.IO;
using BrataNia.Client.Sync.Channel;
using BrataNia.Client.Sync.Configuration;
using BrataNia.Client.Sync.Helper;
using BrataNia.Client.Sync.LeapMessages;
using BrataNia.Client.Sync.Model;
using BrataNia.Common;
using BrataNia.Common.Xml;

namespace BrataNia.Client.Sync.Repositories
{
	internal class FileCommonLeapDataRepository : ICommonLeapDataRepository
	{
		/// <summary>
		/// Used only to enqueue FileChange messages after saves that return true.
		/// </summary>
		readonly INordeDorCommunicator _nordeDorCommunicator;

		public FileCommonLeapDataRepository()
		{
			_nordeDorCommunicator = ObjectBuilderFactory.Instance().GetBuilder().Get<INordeDorCommunicator>();
		}

		public void SaveSearchMenu(SearchMenu searchMenu)
		{
			Arguments.EnsureNotNull(searchMenu, "searchMenu");
			var fileName = Path.Combine(ContextManager.CurrentContext.Storage.SearchFolder, "SearchMenu.xml");
			XmlFile.ExclusiveSave(searchMenu.Data, fileName);
		}

		/// <param name="notifyNordeDor">Set to true to have file change notification sent to the nordedor.</param>
		public void SaveFieldTranslation(FieldTranslation fieldTranslation, bool notifyNordeDor = true)
		{
			Arguments.EnsureNotNull(fieldTranslation, "fieldTranslation");
			var fileName = Path.Combine(ContextManager.CurrentContext.Storage.AdminFolder, "FieldTranslation.xml");
			// The && short-circuits, so the message is built only when the save returned true.
			// Passing false for notifyNordeDor still writes the file.
			if (XmlFile.ExclusiveSave(fieldTranslation.Data, fileName) && notifyNordeDor)
				_nordeDorCommunicator.Enqueue(new FileUpdateMessage
				{
					Action = LeapMessages.Action.FileChange,
					FilePaths = new List<string> { fileName }
				});
		}

		public void SaveFirmInfo(FirmInfo firmInfo, bool notifyNordeDor = true)
		{
			Arguments.EnsureNotNull(firmInfo, "firmList");
			var fileName = Path.Combine(ContextManager.CurrentContext.Storage.AdminFolder, "Firm.xml");
			if (XmlFile.ExclusiveSave(firmInfo.Data, fileName) && notifyNordeDor)
				_nordeDorCommunicator.Enqueue(new FileUpdateMessage
				{
					Action = LeapMessages.Action.FileChange,
					FilePaths = new List<string> { fileName }
				});
		}

		public void SaveUser(UserInfo user)
		{
			Arguments.EnsureNotNull(user, "userList");
			var fileName = Path.Combine(ContextManager.CurrentContext.Storage.AdminFolder, "User.xml");
			XmlFile.ExclusiveSave(user.Data, fileName);
		}

		public void SaveSearchDefaultLocation(SearchDefaultLocation searchDefaultLocation)
		{
			Arguments.EnsureNotNull(searchDefaultLocation, "searchDefaultLocation");
			var fileName = Path.Combine(ContextManager.CurrentContext.Storage.SearchFolder, "SearchDefaultLocation.xml");
			XmlFile.ExclusiveSave(searchDefaultLocation.Data, fileName);
		}

		public void SaveSearchMapping(SearchMapping searchMapping)
		{
			Arguments.EnsureNotNull(searchMapping, "searchMapping");
			var fileName = Path.Combine(ContextManager.CurrentContext.Storage.SearchFolder, "SearchMapping.xml");
			XmlFile.ExclusiveSave(searchMapping.Data, fileName);
		}
		
		public void SaveInfotrackMapping(InfotrackMapping infotrackMapping)
		{
			var fileName = Path.Combine(ContextManager.CurrentContext.Storage.SearchFolder, "InfotrackMapping.xml");
			// Only the Request child of the mapping data is written, not the whole element.
			XmlFile.ExclusiveSave(infotrackMapping.Data.Element("Request"), fileName);
		}

		/// <param name="notifyNordeDor">Set to true to have file change notification sent to the nordedor.</param>
		public void SaveCommentaryList(CommentaryList commentaryList, bool notifyNordeDor = true)
		{
			Arguments.EnsureNotNull(commentaryList, "commentaryList");
			var fileName = Path.Combine(ContextManager.CurrentContext.Storage.PrecedentsFolder, "CommentaryList.xml");
			if (XmlFile.ExclusiveSave(commentaryList.Data, fileName) && notifyNordeDor)
				_nordeDorCommunicator.Enqueue(new FileUpdateMessage
				{
					Action = LeapMessages.Action.FileChange,
					FilePaths = new List<string> { fileName }
				});
		}

		public FirmInfo FindFirmInfo()
		{
			// Reads Firm.xml on every call, and nothing is cached.
			return new FirmInfo(XmlFile.ExclusiveRead(Path.Combine(ContextManager.CurrentContext.Storage.AdminFolder, "Firm.xml")));
		}

		public void SaveBranchList(BranchList branchList, bool notifyNordeDor = true)
		{
			var fileName = Path.Combine(ContextManager.CurrentContext.Storage.AdminFolder, "BranchList.xml");

			// Here the notification depends on the value BranchList.Save returns rather than on
			// ExclusiveSave.
			var hasChanged = branchList.Save(fileName);
			if (hasChanged && notifyNordeDor)
				_nordeDorCommunicator.Enqueue(new FileUpdateMessage
				{
					Action = LeapMessages.Action.FileChange,
					FilePaths = new List<string> { fileName }
				});
		}

		public BranchList FindBranchInfoList()
		{
			return new BranchList(XmlFile.ExclusiveRead(Path.Combine(ContextManager.CurrentContext.Storage.AdminFolder, "BranchList.xml")));
		}

		public void SaveSearchTermsConditions(SearchTermsConditions searchTermsCond)
		{
			var path = Path.Combine(ContextManager.CurrentContext.Storage.SearchFolder, "Searching T&C.txt");

			// The output is plain text, not XML. FileMode.Create overwrites any existing file, the
			// element's text Value is written, and no notification follows.
			using (var outFile = new StreamWriter(File.Open(path, System.IO.FileMode.Create)))
			{
				outFile.Write(searchTermsCond.Data.Value);
			}
		}

		public void SaveBranch(BranchInfo branch)
		{
			// This is a read-modify-write of the whole BranchList.xml: the existing list is
			// loaded, the branch is added or updated, and the file is saved. A notification is
			// sent whenever Save returns true, and there is no flag to turn it off.
			var branchList = FindBranchInfoList();
			branchList.AddOrUpdate(branch);

			var fileName = Path.Combine(ContextManager.CurrentContext.Storage.AdminFolder, "BranchList.xml");
			if (branchList.Save(fileName))
				_nordeDorCommunicator.Enqueue(new FileUpdateMessage
				{
					Action = LeapMessages.Action.FileChange,
					FilePaths = new List<string> { fileName }
				});
		}

		/// <param name="notifyNordeDor">Set to true to have file change notification sent to the nordedor.</param>
		public void SaveBLFLMapping(BLFLMapping blflMapping, bool notifyNordeDor = true)
		{
			Arguments.EnsureNotNull(blflMapping, "blflMapping");
			var fileName = Path.Combine(ContextManager.CurrentContext.Storage.AdminFolder, "BLFLMapping.xml");
			if (XmlFile.ExclusiveSave(blflMapping.Data, fileName) && notifyNordeDor)
				_nordeDorCommunicator.Enqueue(new FileUpdateMessage
				{
					Action = LeapMessages.Action.FileChange,
					FilePaths = new List<string> { fileName }
				});
		}

		public IRepository New()
		{
			// Each new instance resolves its own communicator from the object builder.
			return new FileCommonLeapDataRepository();
		}
	}
}
