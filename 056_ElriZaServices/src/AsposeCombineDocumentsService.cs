/*
 * Combines a list of Word documents into one file using Aspose.Words. Each document is opened,
 * mail-merged against one data row, and its content controls and fields are flattened to plain
 * text. Every later document is then appended to the first one, which is saved over its own path.
 * Row 0 of mergeFileData holds the field names, and row n holds the values for the nth document
 * (1-based). The licence is set in the constructor, before any document is opened.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Aspose.Words;
using Aspose.Words.Markup;
using Aspose.Words.Fields;

namespace ElriZa.Services
{
    public class AsposeCombineDocumentsService
    {
        public AsposeCombineDocumentsService()
        {
            // Sets the licence once per instance, so it is in place before CombineDocuments opens
            // any Document.
            RegisterAspose();
        }

        public string CombineDocuments(List<string> documents, List<string[]> mergeFileData)
        {
            // An empty list returns an empty string, and no file is read or written.
            if(documents.Count == 0)
            {
                return string.Empty;
            }

            var firstPath = documents.First();
            var firstDocument = new Document(firstPath);

            // Passes 1 because row 0 holds the field names. The document at list index i uses row
            // i+1, so the third document (index 2) is merged with row 3.
            MergeDocument(firstDocument, mergeFileData, 1);
            ConvertFieldsToStaticText(firstDocument);

            for (int rowNumber = 1; rowNumber < documents.Count; rowNumber++)
            {
                var document = new Document(documents[rowNumber]);
                MergeDocument(document, mergeFileData, rowNumber + 1);
                ConvertFieldsToStaticText(document);
                // KeepSourceFormatting keeps each appended document's own styles rather than
                // mapping them onto the first document's styles.
                firstDocument.AppendDocument(document, ImportFormatMode.KeepSourceFormatting);
            }

            // Writes the combined result over the first input file and returns that same path.
            firstDocument.Save(firstPath);
            return firstPath;
        }

        private void MergeDocument(Document document, List<string[]> mergeFileData, int documentNumber)
        {
            var mergeData = GetMergeData(mergeFileData, documentNumber);
            // When there is no data row for this document, no merge runs, and its fields are still
            // unlinked afterwards with their existing results.
            if (mergeData != null)
            {
                var fieldNames = mergeFileData[0];
                document.MailMerge.Execute(fieldNames, mergeData);
            }
        }
        private string[] GetMergeData(List<string[]> mergeFileData, int rowNumber)
        {
            // Returns null when there is no data or too few rows. For example, a header plus two
            // value rows gives Count 3, so document number 3 gets null because 3 is not greater
            // than 3.
            if (mergeFileData != null && mergeFileData.Count > rowNumber)
            {
                return mergeFileData[rowNumber];
            }

            return null;
        }
        private void ConvertFieldsToStaticText(Document document)
        {
            //foreach sdt
            foreach (StructuredDocumentTag sdt in document.GetChildNodes(NodeType.StructuredDocumentTag, true).ToList())
            {
                // ToList takes a snapshot of the tags before any are removed. RemoveSelfOnly drops
                // the tag wrapper and keeps the content inside it.
                sdt.RemoveSelfOnly();
            }

            // Unlink replaces each field with its current result text, so the merged values become
            // static and no longer update.
            document.Range.Fields.Cast<Field>().ToList().ForEach(f => f.Unlink());
        }

        private void RegisterAspose()
        {
            var wordsLicense = new Aspose.Words.License();
            // The licence file name is relative, so it resolves against the process's current
            // working directory.
            wordsLicense.SetLicense("Aspose.Total.lic");
        }
    }
}
