/*
 * Builds Word content controls (structured document tags) and binds them to custom XML. The two
 * block overloads and the run variant all take their properties from one private builder, which
 * sets the title as alias, sets the tag, adds a placeholder and, for plain text, adds a multi-line
 * text marker. They differ only in where the text goes: a paragraph, optionally styled, or
 * directly a run. AddBinding is called afterwards on a built control to attach an XPath data
 * binding to its properties.
 */
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Wordprocessing;

namespace ElriZa.Content
{
	public class TextFieldService : ITextFieldService
	{

		public void AddBinding(SdtElement contentControl, string customXmlNameSpace, string xpath)
		{
			// The prefix ns0 is mapped to the given namespace, so xpath must use that prefix, e.g.
			// namespace urn:x with xpath /ns0:Root/ns0:Name.
			var customXmlNameSpaceAttribute = string.Format(@"xmlns:ns0='{0}'", customXmlNameSpace);
			var dataBinding = new DataBinding()
			{
				XPath = xpath,
				PrefixMappings = customXmlNameSpaceAttribute
			};

			// Requires SdtProperties to be present, as in controls from the Create methods; each
			// call appends another DataBinding rather than replacing one already there.
			contentControl.SdtProperties.AppendChild(dataBinding);
		}

        public SdtBlock CreateBlockContentControl(string title, string tag, string text, string styleId, bool IsPlainText = true)
		{
			var sdtProperties = CreateContentControlProperties(title, tag, IsPlainText);
			var run = new Run(new Text(text));
			var style = new ParagraphStyleId { Val = styleId };
			var paragraphProperties = new ParagraphProperties(style);
			var paragraph = new Paragraph(paragraphProperties, run);
			var sdtContentBlock = new SdtContentBlock(paragraph);
			var sdtBlock = new SdtBlock(sdtProperties, sdtContentBlock);
			return sdtBlock;
		}

        public SdtBlock CreateBlockContentControl(string title, string tag, string text, bool IsPlainText = true)
        {
            var sdtProperties = CreateContentControlProperties(title, tag, IsPlainText);
            var run = new Run(new Text(text));
            var paragraph = new Paragraph(run);
            var sdtContentBlock = new SdtContentBlock(paragraph);
            var sdtBlock = new SdtBlock(sdtProperties, sdtContentBlock);
            return sdtBlock;
        }

        public SdtRun CreateRunContentControl(string title, string tag, string text, bool IsPlainText = true)
		{
			var sdtProperties = CreateContentControlProperties(title, tag, IsPlainText);
			// Like the block overloads, the text is wrapped in a Text element inside the run.
			var sdtContentRun = new SdtContentRun(new Run(new Text(text)));
			var sdtRun = new SdtRun(sdtProperties, sdtContentRun);

			return sdtRun;
		}

        private SdtProperties CreateContentControlProperties(string title, string tag, bool IsPlainText = true)
        {
            var placeholder = new SdtPlaceholder();
            placeholder.DocPartReference = new DocPartReference();
            placeholder.DocPartReference.Val = "";
         
            // Alias carries the display title and Tag the key, in that child order, ahead of the
            // optional plain-text marker.
            var sdtProperties = new SdtProperties(new SdtAlias { Val = title }, new Tag { Val = tag }, placeholder);
            if(IsPlainText)
                sdtProperties.AppendChild(new SdtContentText { MultiLine = new OnOffValue(true)});              
            return sdtProperties;
        }
    }
}
