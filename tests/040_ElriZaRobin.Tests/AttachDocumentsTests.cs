using System;
using System.Collections.ObjectModel;
using System.Linq;
using ElriZa.Robin.Model;
using ElriZa.Robin.OutlookShare;
using Prism.Events;
using Xunit;

namespace ElriZa.Robin.Tests
{
    /// <summary>
    /// The attach documents window's view model: what it hands the mail for the chosen documents.
    /// </summary>
    [Collection("host")]
    public class AttachDocumentsTests
    {
        public AttachDocumentsTests(RobinHost host)
        {
        }

        [Fact]
        public void Each_chosen_document_names_the_matter_it_is_attached_from()
        {
            var matterId = Guid.NewGuid();
            var output = new AttachDocumentOutput();
            var viewModel = new AttachDocumentsWindowViewModel(new Context { MatterId = matterId }, null, new EventAggregator(), output);
            viewModel.AddObvoLioViewTypes();
            viewModel.SelectedShareType = "Original";
            viewModel.SelectedDocuments = new ObservableCollection<DocumentNodeModel> { new DocumentNodeModel { NodeId = "d1", Name = "Letter", Ext = "docx" } };

            viewModel.AttachCommand.Execute();

            Assert.Equal(matterId.ToString(), (string)output.Attachments.Single().Element("MatterId"));
        }
    }
}
