/*
 * Excel counterpart of the Word custom XML contract: it inserts, deletes, updates and reads back
 * fields held in a workbook's custom XML, renames worksheet references in cells, and creates,
 * updates, saves or clears the token on TalveRexumentData.
 */
using ElriZa.Content.Models;
using ElriZa.Content.Repository;
using ElriZa.Services.Models;
using Microsoft.Office.Interop.Excel;
using System;
using ElriZa.Services.Contracts;

namespace ElriZa.Services.Interfaces
{
	public interface IExcelCustomXmlService
	{
		void InsertField(ILeapTable leapTable, LocalAlbeRel field, ILeapWorkbookInfo leapWorkbookInfo);

		void DeleteFields(ILeapWorkbookInfo leapWorkbookInfo, bool firstCellOnly, bool clearValue);

		void DeleteOldField(ILeapWorkbookInfo leapWorkbookInfo);

		void UpdateFields(ILeapWorkbookInfo leapWorkbookInfo);

		void GetCellValuesFromCustomXml(ILeapWorkbookInfo leapWorkbookInfo, Boolean displayValues);

		void UpdateCellReference(ILeapWorkbookInfo leapWorkbookInfo, string oldWorksheetName, string newWorksheetName);

		/// <summary>
		/// Unlike the Word version, setToken and resetIsReadyFlag have no defaults here.
		/// </summary>
		TalveRexumentData UpdateTalveRexumentData(ILeapWorkbookInfo talveRexInfo, IDataStore dataStore, Boolean setToken, Boolean resetIsReadyFlag);

		void ClearTokenOnTalveRexumentData(Workbook document);

		TalveRexumentData CreateNewTalveRexumentData(ILeapWorkbookInfo oTalveRex);

		void SaveTalveRexumentData(TalveRexumentData docData, IDataStore dataStore);
	}
}
