/*
 * Contract for the custom XML parts a Word document carries. It combines or copies parts from a
 * precedent into a container, removes unreferenced parts, checks for content controls, LeapAsks,
 * signatures, table fields, templates and bookmark fields, and reads, saves, removes or updates
 * TalveRexumentData. Many checks come as overloads for an interop Document, an OpenXML
 * WordprocessingDocument or an IDataStore, so callers can use whichever view of the document they
 * hold. Field updates run either in full through UpdateFields or partially through the async
 * UpdateFieldsPartial.
 */
using DocumentFormat.OpenXml.Packaging;
using ElriZa.Content.Models;
using ElriZa.Content.Repository;
using Microsoft.Office.Interop.Word;
using System;

public interface ICustomXmlService
{
    void CleanupUnreferencedCustomXml(Document document);
    void CombineCustomXml(Document precedentDoc, Document containerDoc);
    /// <summary>
    /// Unlike CombineCustomXml, this works on two WordDocumentDataStore objects and takes an
    /// XmlConfig.
    /// </summary>
    void CopyCustomXml(WordDocumentDataStore precedentDataStore, WordDocumentDataStore containerDataStore, XmlConfig config);

    bool HasContentControls(Document document);
    bool HasContentControls(IDataStore dataStore);
    bool HasLeapAsks(IDataStore dataStore);
    bool HasLeapAsks(WordprocessingDocument document);
    bool HasLeapAsks(Document document);
    bool HasTalveRexumentData(IDataStore dataStore);
    bool HasSignatures(Document document);
    bool HasSignatures(WordprocessingDocument document);
    bool HasTableFields(Document document);
    bool HasTemplate(IDataStore dataStore);

    void RemoveTalveRexumentData(IDataStore dataStore);
    /// <summary>
    /// Pairs with GetTalveRexumentData and RemoveTalveRexumentData, which read and drop the same data
    /// through the same IDataStore.
    /// </summary>
    void SaveTalveRexumentData(TalveRexumentData docData, IDataStore dataStore);
    TalveRexumentData GetTalveRexumentData(IDataStore dataStore);
    void ClearTokenOnTalveRexumentData(Document document);
    void WordCustomPartWriteOneElement(Document document, string elementName, string elementValue);
    string WordCustomPartReadElementValue(Document document, string elementName);
    /// <summary>
    /// Returns an Office core CustomXMLPart chosen by its namespace URI.
    /// </summary>
    Microsoft.Office.Core.CustomXMLPart GetCustomPartByNameSpaceUri(Document document, string nameSpaceUri);
    bool HasBookmarkFields(Document document);
    bool HasBookmarkFields(IDataStore dataStore);

    void UpdateDefaultTable(Document document, string defaultTable);
    void UpdateRenmeNiaAddInData(Document document, string renmeNiaAddInData);

    string GetDocumentVersionId(IDataStore dataStore);

    void AddCortoPromptRunnerXMLPart(WordprocessingDocument document);
    [Obsolete("It stands now on DataStore level")]
    bool GetIsCoauthoringDocument(IDataStore dataStore);

    /// <summary>
    /// updateAllCustomXmlParts is optional and false by default.
    /// </summary>
    void UpdateFields(ElriZa.Services.Contracts.ITalveRexumentInfo talveRexumentInfo, System.Collections.Generic.List<string> changedFields, bool updateAllCustomXmlParts = false);
    System.Threading.Tasks.Task UpdateFieldsPartial(ElriZa.Services.Contracts.ITalveRexumentInfo talveRexumentInfo, System.Collections.Generic.List<string> changedFields);
    /// <summary>
    /// resetIsReadyFlag defaults to false, and the updated TalveRexumentData is returned to the
    /// caller.
    /// </summary>
    TalveRexumentData UpdateTalveRexumentData(ElriZa.Services.Contracts.ITalveRexumentInfo talveRexumentInfo, IDataStore dataStore, bool setToken, bool resetIsReadyFlag = false);
    /// <summary>
    /// The document's stored entries of one kind (fields, table fields, …) that match.
    /// </summary>
    System.Collections.Generic.List<T> GetFields<T>(ElriZa.Services.Contracts.ITalveRexumentInfo talveRexumentInfo, Func<T, bool> predicate);
    void EnsureDocumentHasTalveRexumentData(ElriZa.Services.Contracts.ITalveRexumentInfo talveRexumentInfo);
}
