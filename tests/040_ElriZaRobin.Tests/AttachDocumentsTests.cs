using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Threading.Tasks;
using AutoMapper;
using ElriZa.Robin.Model;
using ElriZa.Robin.OutlookShare;
using ElriZa.Services.Contracts;
using ElriZa.Services.Contracts.Model;
using ElriZa.Services.Contracts.Models;
using ElriZa.Services.DI;
using Microsoft.Extensions.DependencyInjection;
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

        // The matter's documents and the file types a link can share, as the two web APIs give them.
        private class MatterApis : IMatterCorrespondenceService, IObvoLioIntegratorApiService
        {
            public Task<List<DocumentNode>> GetMatterCorrespondenceListAsync(string matterId, string token, bool useLocalResources = false) => Task.FromResult(new List<DocumentNode>
            {
                new DocumentNode { NodeId = "f1", Name = "Letters", DocumentNodes = new List<DocumentNode>
                {
                    new DocumentNode { NodeId = "d1", Name = "Letter", Ext = "docx", DocTypeId = 1 },
                    new DocumentNode { NodeId = "d2", Name = "Recording", Ext = "mp3", DocTypeId = 1 }
                } }
            });
            public Task<List<string>> GetValidFileTypesAsync(string accessToken) => Task.FromResult(new List<string> { "DOCX", "PDF" });
            public Task<ObvoLioShareV2Response> PostShareMessageV2Async(string matterId, List<string> documentIds, List<ObvoLioRecipient> shareRecipients, ObvoLioDocumentAccessType accessType, string convertOption, string accessToken) => throw new NotSupportedException();
            public Task<ObvoLioWhiteLabel> GetWhiteLabelSettingsAsync(string firmId, string accessToken) => throw new NotSupportedException();
        }

        [Fact]
        public void A_file_a_link_cannot_share_is_back_in_its_folder_when_the_user_returns_to_attachments()
        {
            var host = ServiceLocator.ServiceProvider;
            var apis = new MatterApis();
            ServiceLocator.ServiceProvider = new ServiceCollection().AddSingleton<IMatterCorrespondenceService>(apis).AddSingleton<IObvoLioIntegratorApiService>(apis).BuildServiceProvider();
            AttachDocumentsWindowViewModel viewModel;
            try
            {
                viewModel = new AttachDocumentsWindowViewModel(new Context { MatterId = Guid.NewGuid(), IsObvoLioAvailable = true, AttachmentRecordIds = new List<string>() },
                    new MapperConfiguration(c => c.CreateMap<DocumentNode, DocumentNodeModel>()).CreateMapper(), new EventAggregator(), new AttachDocumentOutput());
            }
            finally
            {
                ServiceLocator.ServiceProvider = host;
            }
            viewModel.LoadedCommand.Execute();

            viewModel.AttachmentModeChangeCommand.Execute("ObvoLio");
            Assert.Equal(new[] { "Letter" }, viewModel.DocumentNodes.Single().DocumentNodes.Select(d => d.Name));
            viewModel.AttachmentModeChangeCommand.Execute("Attachment");

            Assert.Equal(new[] { "Letter", "Recording" }, viewModel.DocumentNodes.Single().DocumentNodes.Select(d => d.Name));
        }
    }
}
