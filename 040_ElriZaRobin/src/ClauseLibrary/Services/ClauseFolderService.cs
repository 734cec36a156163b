/*
 * Reads and writes a clause folder id kept in a Word document's custom XML part, under one fixed
 * element name. The work goes through the custom XML service taken from the service locator.
 */
using ElriZa.Robin.ClauseLibrary.Interfaces;
using ElriZa.Services;
using ElriZa.Services.DI;

namespace ElriZa.Robin.ClauseLibrary.Services
{
    public partial class ClauseFolderService : IClauseFolderService
    {
        /// <summary>
        /// Both methods use this element name, so a value written by SetClauseFolderId is the one
        /// GetClauseFolderId reads back.
        /// </summary>
        private const string CLAUSE_FOLDER_ID = "LEAPClauseFolderId";

        public ClauseFolderService()
        {
            // The service is resolved at construction, so the locator must be set up before this
            // class is created.
            _customXmlService = ServiceLocator.Resolve<ICustomXmlService>();
        }

        public string GetClauseFolderId(TalveRexumentInfo talveRexumentInfo)
        {
            return _customXmlService.WordCustomPartReadElementValue(talveRexumentInfo.WordDocument, CLAUSE_FOLDER_ID);
        }

        public void SetClauseFolderId(TalveRexumentInfo talveRexumentInfo, string clauseFolderId)
        {
            _customXmlService.WordCustomPartWriteOneElement(talveRexumentInfo.WordDocument, CLAUSE_FOLDER_ID, clauseFolderId);
        }
    }
}
