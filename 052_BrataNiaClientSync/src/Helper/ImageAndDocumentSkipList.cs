using System.Linq;
using System.Xml.Linq;
using BrataNia.Client.Sync.Configuration;
using log4net;
using log4net.Repository;

namespace BrataNia.Client.Sync.Helper
{
	using System;
	using System.Collections.Generic;
	using System.IO;

	/// <summary>
	/// Names of documents to skip, kept in memory and written to skiplist.xml after every change.
	/// </summary>
	class ImageAndDocumentSkipList : IImageAndDocumentSkipList
	{
		private readonly List<string> _skipList;
		private readonly string _folder;
		private readonly ILog _log;

		public ImageAndDocumentSkipList()
			: this(null)
		{
		}

		/// <summary>
		/// Initializes a new instance of the ImageAndDocumentSkipList class.
		/// The skip list persist in a xml file named skiplist.xml.
		/// </summary>
		/// <param name="folder">where the xml document should be saved. If folder is not provided then the admin folder of the current context's storage is used.</param>
		public ImageAndDocumentSkipList(string folder)
		{
			_folder = folder;
			_log = LogManager.GetLogger("ImageAndDocumentSkipList");

			// The list is filled from an existing skiplist.xml, if one can be read.
			_skipList = new List<string>();
			try
			{
				var fileName = SkipListFileName();
				if (File.Exists(fileName))
				{
					_skipList.AddRange(XElement.Load(fileName).Elements("File").Select(e => e.Value));
				}
			}
			catch (Exception ex)
			{
				_log.Error(ex);
			}
		}

		public void Put(string documentName)
		{
			// Duplicates are allowed, and Remove drops only the first match.
			_skipList.Add(documentName);
			SaveSkipList();
		}

		public void Remove(string documentName)
		{
			_skipList.Remove(documentName);
			SaveSkipList();
		}

		public bool Contains(string documentName)
		{
			return _skipList.Contains(documentName);
		}

		private void SaveSkipList()
		{

			// A failed save is only logged, so memory and file can differ until the next
			// successful save.
			try
			{
				var xml = new XElement("SkipFiles", _skipList.Select(s => new XElement("File", s)));
				xml.Save(SkipListFileName());
			}
			catch (Exception ex)
			{
				_log.Error(ex);
			}
		}

		private string SkipListFileName()
		{
			return Path.Combine(Folder, "skiplist.xml");
		}

		private string Folder
		{
			get
			{
				// The fallback folder is read from the current context at each save, not fixed at
				// construction.
				if (string.IsNullOrWhiteSpace(_folder))
				{
					return ContextManager.CurrentContext.Storage.AdminFolder;
				}

				return _folder;
			}
		}
	}
}
