using System.Xml.Serialization;

namespace ElriZa.Robin.Settings
{
	/// <summary>
	/// Holds the options the dialog reports back, one property per setting, grouped by the add-in
	/// each applies to. Every property has a public getter and setter, so a new setting only needs
	/// a matching property here.
	/// </summary>
	public class SettingsOutput
	{
		#region General Settings
		/// <summary>
		/// CleanContactsAtStartup
		/// </summary>
		/// <returns>bool</returns>
		public bool CleanContactsAtStartup { get; set; }

		/// <summary>
		/// CleanMatterBasedCache
		/// </summary>
		/// <returns>bool</returns>
		public bool CleanMatterBasedCache { get; set; }

		/// <summary>
		/// UseOutlookAddressBook
		/// </summary>
		/// <returns>bool</returns>
		public bool UseOutlookAddressBook { get; set; }

		/// <summary>
		/// Unlike its neighbours this flag has no summary; it sits among the general settings and
		/// is read and written like the other booleans.
		/// </summary>
		public bool IncludeClientNameInSubject { get; set; }

        /// <summary>
        /// AutoRouting
        /// </summary>
        /// <returns>bool</returns>
        public bool AutoRouting { get; set; }

        /// <summary>
        /// MoveAssignedEmail
        /// </summary>
        /// <returns>bool</returns>
        public bool MoveAssignedEmail { get; set; }

        /// <summary>
        /// CloseAssignedEmail
        /// </summary>
        /// <returns>bool</returns>
        public bool CloseAssignedEmail { get; set; }

        /// <summary>
        /// CreateDocumentCompletesTask
        /// </summary>
        /// <returns>bool</returns>
        public bool CreateDocumentCompletesTask { get; set; }

        /// <summary>
        /// MoveAssignedTask
        /// </summary>
        /// <returns>bool</returns>
        public bool MoveAssignedTask { get; set; }

        /// <summary>
        /// SuggestMatters
        /// </summary>
        /// <returns>bool</returns>
        public bool SuggestMatters { get; set; }

        /// <summary>
        /// IncludeSubject
        /// </summary>
        /// <returns>bool</returns>
        public bool IncludeSubject { get; set; }

        /// <summary>
        /// SelectedAttachmentSource
        /// </summary>
        /// <returns>string</returns>
        public string SelectedAttachmentSource { get; set; }
        #endregion

        #region Excel
        /// <summary>
        /// ScreenUpdatingExcel
        /// </summary>
        /// <returns>bool</returns>
        public bool ScreenUpdatingExcel { get; set; }

		/// <summary>
		/// PromptForReasonOnDocumentSaveExcel
		/// </summary>
		/// <returns>bool</returns>
		public bool PromptForReasonOnDocumentSaveExcel { get; set; }
		#endregion

		#region Word
		/// <summary>
		/// ScreenUpdatingWord
		/// </summary>
		/// <returns>bool</returns>
		public bool ScreenUpdatingWord { get; set; }

		/// <summary>
		///  PromptForReasonOnDocumentSaveWord
		/// </summary>
		/// <returns>bool</returns>
		public bool PromptForReasonOnDocumentSaveWord { get; set; }

		// Word plugin advanced comment behavior setting property
		/// <summary>
		/// PromptDocumentBehaviorSelectionWord
		/// </summary>
		/// <returns>string</returns>
		public string PromptDocumentBehaviorSelectionWord { get; set; }

		/// <summary>
		/// ShowBookmarks
		/// </summary>
		/// <returns>bool</returns>
		public bool ShowBookmarks { get; set; }
		#endregion

		#region Outlook
		//Outlook plugin setting property
		/// <summary>
		/// AssignLeapCategoryToEmails
		/// </summary>
		/// <returns>bool</returns>
		public bool AssignLeapCategoryToEmails { get; set; }
        #endregion

        #region Outlook AutoTime
        /// <summary>
        /// EnableAutotimeForAttachments
        /// </summary>
        /// <returns>bool</returns>
        public bool EnableAutotimeForAttachments { get; set; }

        /// <summary>
        /// SetCurrentDateToEmails
        /// </summary>
        /// <returns>bool</returns>
        public bool SetCurrentDateToEmails { get; set; }

        /// <summary>
        /// MaxActivityPropertyTime
        /// </summary>
        /// <returns>int</returns>
        public int MaxActivityPropertyTime { get; set; }

		/// <summary>
		/// PreviewMailAutotimeEntryMinSeconds
		/// </summary>
		/// <returns>int</returns>
		public int PreviewMailAutotimeEntryMinSeconds { get; set; }
        #endregion
    }

}
