using ElriZa.Content.Enotes;
using ElriZa.Templates.AppData;
using Newtonsoft.Json.Linq;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Xml;
using System.Xml.Linq;
using System.Xml.XPath;
using Xunit;

namespace ElriZa.Content.Tests
{
    public class EnoteTests
    {
        private const string Ns = "http://LeapTemplateData.com";
        private const string TemplateData =
            "<ns0:LeapTemplateData xmlns:ns0=\"" + Ns + "\" Client=\"Jane\">" +
            "<ns0:Parties><ns0:item __id=\"r1\" Name=\"Ann\" /><ns0:item __id=\"r2\" Name=\"Bob\" /></ns0:Parties>" +
            "<ns0:eNotes><ns0:Parties><ns0:item __id=\"r1\"><ns0:Name index=\"1\" note=\"Vendor\" /></ns0:item></ns0:Parties>" +
            "<ns0:caMatter><ns0:clients><ns0:item __id=\"m1\"><ns0:Phone index=\"2\" note=\"mobile\" /></ns0:item></ns0:clients></ns0:caMatter>" +
            "</ns0:eNotes></ns0:LeapTemplateData>";

        [Fact]
        public void ReadsENoteTablesAndMergesThemIntoTableValues()
        {
            var template = new TemplateParser().Parse("Sale", "AU", XElement.Parse(TemplateData));
            var matterValues = new Dictionary<string, string> { { "clients", "[{\"__id\":\"m1\",\"Phone\":\"0400\"},{\"__id\":\"m2\",\"Phone\":\"\"}]" } };

            new MatterTableEnoteMerger().Merge(TemplateData, matterValues);
            var merged = XElement.Parse(TemplateDataEnoteTableMerger.MergeEnoteTables(TemplateData));
            var rows = merged.Element(XName.Get("Parties", Ns)).Elements().ToList();
            var clients = JArray.Parse(matterValues["clients"]);

            Assert.Equal("Vendor", template.ENotesList.ENoteTables.Single(t => t.Name == "Parties").Rows["r1"].Cells.Single().Note);
            Assert.Equal("clients", template.ENotesList.MatterENoteTables.Single().Name);
            Assert.Equal(("1", "Vendor"), ((string)rows[0].Attribute("Name_index"), (string)rows[0].Attribute("Name_note")));
            Assert.Null(rows[1].Attribute("Name_note"));
            Assert.Equal(("2", "mobile"), ((string)clients[0]["Phone_index"], (string)clients[0]["Phone_note"]));
            Assert.Null(clients[1]["Phone_note"]);
        }

        [Fact]
        public void ActiveENotesAreKeptThroughSaveAndReload()
        {
            var template = new TemplateParser().Parse("Sale", "AU", XElement.Parse(TemplateData));
            template.ActiveEnotes.AddRow("a1", new List<string> { "1", "Vendor" });

            var reloaded = new TemplateParser().Parse("Sale", "AU", TemplateSerializer.ConvertToXml(template));

            Assert.Equal(new[] { "1", "Vendor" }, reloaded.ActiveEnotes.Rows.Single().Cells);
        }

        [Fact]
        public void EmptyTableHasNoRowsAndKeepsItsColumnsAfterSaveAndReload()
        {
            var template = new LeapTemplate("Sale", "AU");
            template.Tables.Add(new TableValue("Parties", new List<string> { "Name", "Role" }));
            var editorTemplate = new Templates.Editor.LeapTemplate("Sale", "AU");
            editorTemplate.Tables.Add(new Templates.Editor.TableValue("Parties", new List<string> { "Name" }));

            var table = new TemplateParser().Parse("Sale", "AU", TemplateSerializer.ConvertToXml(template)).Tables.Single();
            var editorTable = new Templates.Editor.TemplateParser().Parse("Sale", "AU", Templates.Editor.TemplateSerializer.ConvertToXml(editorTemplate)).Tables.Single();

            Assert.Empty(table.Rows);
            Assert.Equal(new[] { "Name", "Role" }, table.ColumnNames);
            Assert.Empty(editorTable.Rows);
        }

        [Fact]
        public void TemplateDataWithoutENotesIsLeftAlone()
        {
            const string plain = "<ns0:LeapTemplateData xmlns:ns0=\"" + Ns + "\"><ns0:Parties><ns0:item __id=\"r1\" Name=\"Ann\" /></ns0:Parties></ns0:LeapTemplateData>";
            var matterValues = new Dictionary<string, string> { { "clients", "[]" } };

            new MatterTableEnoteMerger().Merge(plain, matterValues);
            new MatterTableEnoteMerger().Merge("", matterValues);

            Assert.Equal(plain, TemplateDataEnoteTableMerger.MergeEnoteTables(plain));
            Assert.Equal("[]", matterValues["clients"]);
        }

        [Fact]
        public void TableValueReadByPathGetsItsENotesOnce()
        {
            var navigator = new XPathDocument(new StringReader(TemplateData)).CreateNavigator();
            var nsManager = new XmlNamespaceManager(new NameTable());
            nsManager.AddNamespace("ns0", Ns);
            var merger = new TableValueEnoteMerger(navigator, nsManager);
            var table = XElement.Parse(TemplateData).Element(XName.Get("Parties", Ns)).ToString();

            var merged = XElement.Parse(merger.Merge("/ns0:LeapTemplateData[1]/ns0:Parties", table));

            Assert.True(merger.ShouldMergeWithEnotes("/ns0:LeapTemplateData[1]/ns0:Parties"));
            Assert.False(merger.ShouldMergeWithEnotes("/ns0:LeapTemplateData[1]/ns0:eNotes/ns0:Parties"));
            Assert.Equal("Vendor", (string)merged.Elements().First().Attribute("Name_note"));
            Assert.Equal(table, merger.Merge("/ns0:LeapTemplateData[1]/ns0:Others", table));
        }
    }
}
