using System.IO;
using System.Linq;
using System.Threading.Tasks;
using ElriZa.Services.Contracts;
using ElriZa.Services.DI;
using ElriZa.Services.Interfaces;
using ElriZa.Services.Models;
using Newtonsoft.Json.Linq;
using Xunit;
using Excel = Microsoft.Office.Interop.Excel;
using Outlook = Microsoft.Office.Interop.Outlook;

namespace ElriZa.Services.Tests
{
    [Collection("host")]
    public class OfficeTests
    {
        private readonly LeapHost _host;

        public OfficeTests(LeapHost host)
        {
            _host = host;
        }

        [Fact]
        public void A_field_inserted_into_a_workbook_lands_in_its_custom_XML_with_the_cell()
        {
            var workbook = new Excel.Application().Workbooks.Add();
            ((Excel.Worksheet)workbook.ActiveSheet).Range["B2"].Select();
            var info = new LeapWorkbookInfo { Workbook = workbook, MatterId = "M1" };
            var table = new RenraRiaTable { Id = "T9", DocName = "Trust", FileOrder = "1" };
            // An API table field with sample data: its value needs no calculation engine.
            var field = new LocalAlbeRel { Id = "F1", DocName = "Balance", DataType = "string", JsPath = "apiTables.Trust.balance", SampleData = new JArray("1,000.00") };

            ServiceLocator.Resolve<IExcelCustomXmlService>().InsertField(table, field, info);

            var stored = new ElriZa.Content.Repository.WordDocumentDataStore(workbook).Get(ElriZa.Content.Repository.XmlConverterFactory.AlbeRelsConfig.XmlNameSpace).Elements().Single();
            Assert.Equal("'Sheet1'!$B$2", (string)stored.Attribute("CellRef"));
            Assert.Equal("Trust.Balance", (string)stored.Attribute("FieldName"));
            Assert.Equal("1,000.00", (string)((Excel.Worksheet)workbook.ActiveSheet).Range["B2"].Value);
        }

        [Fact]
        public async Task Attachments_of_an_HTML_mail_leave_out_images_embedded_in_the_body()
        {
            var app = new Outlook.Application();
            var mail = (Outlook.MailItem)app.CreateItem(Outlook.OlItemType.olMailItem);
            mail.Subject = "Contract";
            var files = Directory.CreateDirectory(Path.Combine(_host.Root, "mail")).FullName;
            File.WriteAllText(Path.Combine(files, "contract.pdf"), "pdf");
            File.WriteAllText(Path.Combine(files, "logo.png"), "png");
            mail.Attachments.Add(Path.Combine(files, "contract.pdf")).PropertyAccessor.SetProperty("http://schemas.microsoft.com/mapi/proptag/0x37140003", 0);
            mail.Attachments.Add(Path.Combine(files, "logo.png")).PropertyAccessor.SetProperty("http://schemas.microsoft.com/mapi/proptag/0x37140003", 4);
            var plain = (Outlook.MailItem)app.CreateItem(Outlook.OlItemType.olMailItem);
            plain.BodyFormat = Outlook.OlBodyFormat.olFormatPlain;
            plain.Attachments.Add(Path.Combine(files, "logo.png"));

            var list = await ServiceLocator.Resolve<IEmailAttachmentService>().GetEmailAttachmentList(
                new EmailAttachmentRequest { MailtItems = new[] { mail, plain } });

            Assert.Equal(new[] { "contract.pdf" }, list[0].EmailAttachmentDetails.Select(a => a.AttachmentName).ToArray());
            Assert.Equal("Contract", list[0].EmailSubject);
            // A plain-text body has no inline images: every attachment counts, no property is read.
            Assert.Equal(new[] { "logo.png" }, list[1].EmailAttachmentDetails.Select(a => a.AttachmentName).ToArray());
        }

        [Fact]
        public async Task An_attachment_of_an_HTML_mail_without_attach_flags_is_listed()
        {
            var mail = (Outlook.MailItem)new Outlook.Application().CreateItem(Outlook.OlItemType.olMailItem);
            var file = Path.Combine(Directory.CreateDirectory(Path.Combine(_host.Root, "mail-flags")).FullName, "deed.pdf");
            File.WriteAllText(file, "pdf");
            mail.Attachments.Add(file);

            var list = await ServiceLocator.Resolve<IEmailAttachmentService>().GetEmailAttachmentList(
                new EmailAttachmentRequest { MailtItems = new[] { mail } });

            Assert.Equal(new[] { "deed.pdf" }, list.Single().EmailAttachmentDetails.Select(a => a.AttachmentName).ToArray());
        }

        [Fact]
        public void Merging_documents_stops_at_the_licence_check()
        {
            Assert.Throws<FileNotFoundException>(() => new AsposeCombineDocumentsService());
        }
    }
}
