/*
 * Manual test harness that runs a field-unlinking pass over three fixed sample documents under the
 * working directory and writes each result beside its input. Unlike Program, it only unlinks
 * fields, one type at a time, and leaves content controls, custom XML parts and the results of
 * other fields as they are.
 */
using Aspose.Words;
using Aspose.Words.Fields;
using System;

namespace MergeFieldRemover
{
    class ProgramSample
    {   
        public static void MainTest(string[] args) //test
        {
            new License().SetLicense("Aspose.Words.lic"); //test

            // Paths are built by appending backslash-separated segments to the current directory,
            // so the sample-docs folder must sit under the directory the process runs from.
            string inputFilePath = System.Environment.CurrentDirectory + "\\sample-docs\\[BEFORE] Direction to Pay.docx"; //test
            string outputFilePath = System.Environment.CurrentDirectory + "\\sample-docs\\[AFTER] Direction to Pay.docx"; //test

            RemoveFields(inputFilePath, outputFilePath);

            inputFilePath = System.Environment.CurrentDirectory + "\\sample-docs\\[BEFORE] Letter - Original Binary.docx"; //test
            outputFilePath = System.Environment.CurrentDirectory + "\\sample-docs\\[AFTER] Letter - Original Binary.docx"; //test

            RemoveFields(inputFilePath, outputFilePath);

            inputFilePath = System.Environment.CurrentDirectory + "\\sample-docs\\welviren-legal\\Email to Purchaser.doc"; //test
            outputFilePath = System.Environment.CurrentDirectory + "\\sample-docs\\welviren-legal\\[AFTER] Email to Purchaser.doc"; //test

            RemoveFields(inputFilePath, outputFilePath);

            Console.WriteLine("Done!");
            // Waits for Enter only under a debugger, so the console output stays visible there.
            if (System.Diagnostics.Debugger.IsAttached)
            {
                Console.ReadLine();
            }
        }

        public static void RemoveFields(string inputFilePath, string outputFilePath)
        {
            ConvertMergeFieldsToStaticText(new Document(inputFilePath), outputFilePath);
        }

        public static bool ConvertMergeFieldsToStaticText(Document asposeDocument, string saveFilePath = null)
        {
            FieldRemover fieldRemover = new FieldRemover();

            // Each type gets its own try, so a failure while unlinking one type does not skip the
            // rest. A Document is passed as the CompositeNode, so the whole document is covered.
            try { fieldRemover.ConvertFieldsToStaticText(asposeDocument, FieldType.FieldMergeField); } catch { }
            try { fieldRemover.ConvertFieldsToStaticText(asposeDocument, FieldType.FieldDate); } catch { }
            try { fieldRemover.ConvertFieldsToStaticText(asposeDocument, FieldType.FieldDocVariable); } catch { }
            try { fieldRemover.ConvertFieldsToStaticText(asposeDocument, FieldType.FieldFormTextInput); } catch { }

            try { fieldRemover.ConvertFieldsToStaticText(asposeDocument, FieldType.FieldHyperlink); } catch { }
            try { fieldRemover.ConvertFieldsToStaticText(asposeDocument, FieldType.FieldIf); } catch { }
            try { fieldRemover.ConvertFieldsToStaticText(asposeDocument, FieldType.FieldRef); } catch { }

            // No UpdateFields call comes before the save, so fields outside the seven types keep
            // their stored results.
            asposeDocument.Save(!string.IsNullOrWhiteSpace(saveFilePath) ? saveFilePath : asposeDocument.OriginalFileName);

            return true;
        }
    }
}
