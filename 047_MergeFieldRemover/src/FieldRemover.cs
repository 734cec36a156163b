/*
 * Converts chosen Aspose.Words fields into the plain text of their current results, unwraps
 * content controls into their parents, and deletes custom XML parts whose schema names contain a
 * substring. Fields are unlinked either for one given type or for the seven types the constructor
 * lists. The operations share only that list and can be called in any order.
 */
using Aspose.Words;
using Aspose.Words.Fields;
using System;
using System.Collections.Generic;
using System.Linq;

namespace MergeFieldRemover
{
    public class FieldRemover
    {
        /// <summary>
        /// Only read after construction; the no-argument overload uses it.
        /// </summary>
        List<FieldType> _fieldsToConvert;

        public FieldRemover()
        {
            _fieldsToConvert = new List<FieldType>();
            _fieldsToConvert.Add(FieldType.FieldIf);
            _fieldsToConvert.Add(FieldType.FieldMergeField);
            _fieldsToConvert.Add(FieldType.FieldDate);
            _fieldsToConvert.Add(FieldType.FieldDocVariable);
            _fieldsToConvert.Add(FieldType.FieldFormTextInput);

            _fieldsToConvert.Add(FieldType.FieldHyperlink);
            _fieldsToConvert.Add(FieldType.FieldRef);
        }

        public void ConvertFieldsToStaticText(CompositeNode compositeNode, FieldType targetFieldType)
        {
            // ToList snapshots the matching fields before any Unlink, so the live field collection
            // is not changed while it is being enumerated.
            compositeNode
                .Range
                .Fields
                .Cast<Field>()
                .Where(f => f.Type == targetFieldType)
                .ToList()
                .ForEach(f => f.Unlink());
        }

        public void ConvertFieldsToStaticText(CompositeNode compositeNode)
        {
            // Exceptions are swallowed, and ForEach stops at the failing field, so any later
            // fields in the list stay as fields.
            try
            {
                compositeNode
                    .Range
                    .Fields
                    .Cast<Field>()
                    .Where(f => _fieldsToConvert.Contains(f.Type))
                    .ToList()
                    .ForEach(f => f.Unlink());
            }
            catch
            { }
        }

        /// <summary>
        /// Replaces each content control in the document with its contents.
        /// </summary>
        /// <param name="doc"></param>
        public void ConvertContentControlToStaticText(Document doc)
        {
            NodeCollection sdtTags = doc.GetChildNodes(NodeType.StructuredDocumentTag, true);

            // Removals show up in the collection, so handling index 0 and removing it on each pass
            // empties it. A nested tag that is moved out stays listed and is unwrapped on a later
            // pass.
            while (sdtTags.Count > 0)
            {
                Aspose.Words.Markup.StructuredDocumentTag currentTag = (Aspose.Words.Markup.StructuredDocumentTag)sdtTags[0];

                CompositeNode parent = currentTag.ParentNode;

                // Moving the first child each time keeps the children in their order. The null
                // check covers an empty tag, since the loop body always runs once.
                do
                {
                    try
                    {
                        if (currentTag.FirstChild != null)
                        {
                            parent.InsertBefore(currentTag.FirstChild, currentTag);
                        }
                    }
                    catch (Exception ex)
                    {
                        //Supress "this node cannot be inserted because it has already been added to another document." exception.
                        //This is because a node was added and not cloned.  So we drop that node and go on.
                        currentTag.FirstChild.Remove();
                    }
                }
                while (currentTag.HasChildNodes);

                currentTag.Remove();
            }

            //Remove the error string "Error! Bookmark not defined." left behind.
            doc.Range.Replace("Error! Bookmark not defined.", "");
        }

        public void RemoveCustomXMLPart(Document doc)
        {
            //See if there are any custom parts.
            Aspose.Words.Markup.CustomXmlPartCollection parts = doc.CustomXmlParts;
            if (parts != null && parts.Count > 0)
            {
                // Counting down keeps RemoveAt from shifting parts not yet visited; with three
                // parts, indexes 2, 1 and 0 are checked.
                for (int n = parts.Count; n > 0; n--)
                {
                    try
                    {
                        int partToRemove = n - 1;
                        // Lowercasing makes the test case-insensitive, and one matching schema
                        // name is enough to remove the part.
                        bool shouldRemove = parts[partToRemove].Schemas.Where(s => s.ToLower().Contains("leap")).FirstOrDefault() != null;
                        
                        if (shouldRemove)
                        {
                            parts.RemoveAt(partToRemove);
                        }
                    }
                    catch (Exception ex)
                    {

                    }
                }
            }
        }
    }
}
