/*
 * Applies an admin sync file to the local repositories, one section element at a time.
 * HandleSyncFile resets the tracker and reads the elements the reader yields for the names in
 * _names. It routes each element by local name to a Handle method, which builds a model from the
 * XML and saves it through one of the repositories. Each Handle method logs and swallows its own
 * exceptions, so a bad section does not stop the ones after it. Twelve handlers tick the tracker
 * after a successful save, and Report then logs an error for each of those twelve left unticked by
 * this file.
 */
using log4net;
using BrataNia.Client.Sync.Model;
using BrataNia.Client.Sync.Repositories;
using BrataNia.Common.Xml;
using BrataNia.Contracts.DataContracts;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;


namespace BrataNia.Client.Sync.Handler
{
    class AdminDataSyncFileHandler : SyncFileHandler
    {
        /// <summary>
        /// Maps each tracked section name to whether it was saved during the current file. Only
        /// twelve names are keys. WordBill, UpdatedMatterTypes, MatterCategories, Containers,
        /// WordTemplateVersionList, InfotrackMapping and BLFLMapping are not tracked, so Report
        /// never shows their absence, and their failures appear only as the exception their handler
        /// logs.
        /// </summary>
        private IDictionary<string, bool> _tracker;
        /// <summary>
        /// Repositories the handlers save into; the constructor replaces any that are passed as
        /// null with a file-based implementation.
        /// </summary>
        private readonly ICommonLeapDataRepository _commonRepo;
        private readonly ITableRepository _tableRepo;
        private readonly IInfoRepository _infoRepo;
        private readonly IMatterTypeRepository _matterTypeRepo;
        private readonly IPrecedentRepository _precedentRepo;
        private readonly INamedItemRepository _listRepo;
        private readonly IContainerRepository _containerRepo;

        /// <summary>
        /// Every argument is null, so each repository falls back to its file-based implementation.
        /// </summary>
        public AdminDataSyncFileHandler() : this(null, null, null, null, null, null, null)
        {
        }

        /// <summary>
        /// Names handed to the element reader for this file type. All 19 have a case in the switch
        /// in HandleSyncFile, so a name added here also needs a case there. If it should appear in
        /// Report, it also needs a tracker entry in both initialisers and a Tick call in its
        /// handler.
        /// </summary>
        private readonly string[] _names = {
                                           AdminDataName.Commentaries,
                                           AdminDataName.CriticalDateSchemes,
                                           AdminDataName.FieldTranslations,
                                           AdminDataName.InfoList,
                                           AdminDataName.Lists,
                                           AdminDataName.Precedents,
                                           AdminDataName.Providers,
                                           AdminDataName.SearchDefaultLocation,
                                           AdminDataName.SearchMapping,
                                           AdminDataName.InfotrackMapping,
                                           AdminDataName.Tables,
                                           AdminDataName.SearchMenu,
                                           AdminDataName.SearchTermsCond,
                                           AdminDataName.WordBill,
                                           AdminDataName.UpdatedMatterTypes,
                                           AdminDataName.MatterCategories,
                                           AdminDataName.Containers,
                                           AdminDataName.WordTemplateVersionList,
                                           AdminDataName.BLFLMapping
                                       };

        private readonly ILog _log = LogManager.GetLogger("AdminDataSyncHandler");

        public AdminDataSyncFileHandler(
            ICommonLeapDataRepository commonRepo,
            ITableRepository tableRepo,
            IInfoRepository infoRepo,
            IMatterTypeRepository matterTypeRepo,
            IPrecedentRepository precedentRepo,
            INamedItemRepository listRepo,
            IContainerRepository containerRepo)
            : base(SyncDataType.Admin)
        {
            // Each null is replaced independently, so a caller may supply any subset of the
            // repositories.
            _commonRepo = commonRepo ?? new FileCommonLeapDataRepository();
            _tableRepo = tableRepo ?? new FileTableRepository();
            _infoRepo = infoRepo ?? new FileInfoRepository();
            _matterTypeRepo = matterTypeRepo ?? new FileMatterTypeRepository();
            _precedentRepo = precedentRepo ?? new FilePrecedentRepository();
            _listRepo = listRepo ?? new FileNamedItemRepository();
            _containerRepo = containerRepo ?? new FileContainerRepository();

            // Same twelve entries that ResetTracker builds; HandleSyncFile resets again before
            // reading, so this only sets the state before the first file.
            _tracker = new Dictionary<string, bool>
                           {
                               { AdminDataName.Commentaries, false },
                               { AdminDataName.CriticalDateSchemes, false },
                               { AdminDataName.FieldTranslations, false },
                               { AdminDataName.InfoList, false },
                               { AdminDataName.Lists, false },
                               { AdminDataName.Precedents, false },
                               { AdminDataName.Providers, false },
                               { AdminDataName.SearchDefaultLocation, false },
                               { AdminDataName.SearchMapping, false },
                               { AdminDataName.Tables, false },
                               { AdminDataName.SearchMenu, false },
                               { AdminDataName.SearchTermsCond , false }
                           };
        }

        protected override void HandleSyncFile(SyncFile file)
        {
            // Must run before reading. If the same instance handles several files, a section
            // ticked in an earlier file would otherwise hide its absence from this one.
            ResetTracker();
            // The reader is disposed when the loop finishes or throws. An exception from the
            // reader itself leaves HandleSyncFile before Report runs.
            using (var elemReader = new XElementReader(file.SyncFileName, _names))
            {
                while (elemReader.Read())
                {
                    var xml = elemReader.Current;
                    // Dispatch is on the local name only, so any namespace is ignored. An element
                    // whose name has no case is skipped without a log entry.
                    switch (xml.Name.LocalName)
                    {
                        case AdminDataName.Commentaries:
                            HandleCommentaries(xml, file.NotifyNordeDor);
                            break;
                        case AdminDataName.CriticalDateSchemes:
                            HandleCriticalDateSchemes(xml, file.NotifyNordeDor);
                            break;
                        case AdminDataName.FieldTranslations:
                            HandleFieldTranslations(xml, file.NotifyNordeDor);
                            break;
                        case AdminDataName.InfoList:
                            HandleInfoList(xml, file.NotifyNordeDor);
                            break;
                        case AdminDataName.Lists:
                            HandleLists(xml, file.NotifyNordeDor);
                            break;
                        case AdminDataName.Precedents:
                            HandlePrecedents(xml, file.NotifyNordeDor);
                            break;
                        case AdminDataName.SearchDefaultLocation:
                            // The search, provider and terms handlers take no notify flag, and
                            // their repository methods are called without one.
                            HandleSearchDefaultLocation(xml);
                            break;
                        case AdminDataName.SearchMapping:
                            HandleSearchMapping(xml);
                            break;
                        case AdminDataName.InfotrackMapping:
                            HandleInfotrackMapping(xml);
                            break;
                        case AdminDataName.Tables:
                            HandleTables(xml, file.NotifyNordeDor);
                            break;
                        case AdminDataName.Providers:
                            HandleProviders(xml);
                            break;
                        case AdminDataName.SearchMenu:
                            HandleSearchMenu(xml);
                            break;
                        case AdminDataName.SearchTermsCond:
                            HandleSearchTermsConditions(xml);
                            break;
                        case AdminDataName.WordBill:
                            HandleWordBill(xml, file.NotifyNordeDor);
                            break;
                        case AdminDataName.UpdatedMatterTypes:
                            HandleMatterTypes(xml, file.NotifyNordeDor);
                            break;
                        case AdminDataName.MatterCategories:
                            HandleMatterCategoryList(xml, file.NotifyNordeDor);
                            break;
                        case AdminDataName.Containers:
                            HandleContainers(xml, file.NotifyNordeDor);
                            break;
                        case AdminDataName.WordTemplateVersionList:
                            HandleWordTemplateVersionList(xml, file.NotifyNordeDor);
                            break;
                        case AdminDataName.BLFLMapping:
                            HandleBLFLMapping(xml, file.NotifyNordeDor);
                            break;
                    }
                }
            }
            // Runs only after the whole file has been read, so it reports on every section of this
            // file at once.
            Report();
        }

        /// <summary>
        /// Replaces the tracker with a fresh map of the twelve tracked names, all false, so every
        /// one must be ticked again by the current file.
        /// </summary>
        private void ResetTracker()
        {
            _tracker = new Dictionary<string, bool>
                           {
                               { AdminDataName.Commentaries, false },
                               { AdminDataName.CriticalDateSchemes, false },
                               { AdminDataName.FieldTranslations, false },
                               { AdminDataName.InfoList, false },
                               { AdminDataName.Lists, false },
                               { AdminDataName.Precedents, false },
                               { AdminDataName.Providers, false },
                               { AdminDataName.SearchDefaultLocation, false },
                               { AdminDataName.SearchMapping, false },
                               { AdminDataName.Tables, false },
                               { AdminDataName.SearchMenu, false },
                               { AdminDataName.SearchTermsCond , false }
                           };
        }

        /// <summary>
        /// Logs one error per tracked name that is still false, and logs the success line only when
        /// there are none. Example: if a file has every tracked section except Tables, or its
        /// Tables save throws, the result is the single error "Failed to handle admin data Tables"
        /// and no success line.
        /// </summary>
        private void Report()
        {
            bool isProcessed = true;
            foreach (var name in _tracker.Keys.Where(key => !_tracker[key]))
            {
                _log.Error("Failed to handle admin data " + name);
                isProcessed = false;
            }

            if (isProcessed)
            {
                _log.Debug("Handle admin data OK.");
            }
        }

        /// <summary>
        /// Marks a section as handled. Only the twelve tracker keys are accepted. Any other name
        /// throws InvalidOperationException, which the calling handler's catch logs like any other
        /// failure.
        /// </summary>
        private void Tick(string dataName)
        {
            if (_tracker.ContainsKey(dataName))
            {
                _tracker[dataName] = true;
            }
            else
            {
                throw new InvalidOperationException("data name " + dataName + " not found");
            }
        }

        /// <summary>
        /// Uses a repository created on each call rather than one passed to the constructor, so
        /// this save cannot be substituted from outside. This section is never ticked.
        /// </summary>
        private void HandleWordTemplateVersionList(XElement wordTemplateVersionListXml, bool notifyNordeDor = true)
        {
            _log.Info("Handle WordTemplateVersionList");
            try
            {
                var fileWordTemplateRepository = new FileWordTemplateRepository();
                fileWordTemplateRepository.SaveVersionListXml(wordTemplateVersionListXml, notifyNordeDor);
            }
            catch (Exception ex)
            {
                _log.Error(ex);
            }
        }

        private void HandleContainers(XElement containersXml, bool notifyNordeDor = true)
        {
            _log.Info("Handle containers");
            try
            {
                // Each child that FindMany returns under the name Precedent becomes one
                // StandardContainer. The loop sits inside the try, so an exception on one
                // container skips all those after it, while those already saved stay saved.
                foreach (var containerXml in containersXml.FindMany("Precedent"))
                {
                    _containerRepo.SaveStandardContainer(new StandardContainer(containerXml), notifyNordeDor);
                }
            }
            catch (Exception ex)
            {
                _log.Error(ex);
            }
        }

        private void HandleMatterTypes(XElement matterTypesXml, bool notifyNordeDor = true)
        {
            _log.Info("Handle MatterTypes");
            try
            {
                // Each matter type is saved, then its list entry is saved or updated. A failure
                // partway leaves the earlier matter types saved, and can leave the failing one
                // saved without its list entry.
                foreach (var matterTypeXml in matterTypesXml.FindMany("MatterType"))
                {
                    var matterType = new MatterType(matterTypeXml);
                    _matterTypeRepo.Save(matterType);
                    var listEntry = matterType.CreateListEntry();
                    _matterTypeRepo.SaveOrUpdateMatterTypeListEntry(listEntry, notifyNordeDor);
                }
            }
            catch (Exception ex)
            {
                _log.Error(ex);
            }
        }

        private void HandleMatterCategoryList(XElement matterCategoryListXml, bool notifyNordeDor = true)
        {
            _log.Info("Handle MatterCategoryList");
            try
            {
                // The whole element becomes one MatterCategoryList; this section is not tracked.
                _matterTypeRepo.SaveMatterCategoryList(new MatterCategoryList(matterCategoryListXml), notifyNordeDor);
            }
            catch (Exception ex)
            {
                _log.Error(ex);
            }
        }

        private void HandleWordBill(XElement wordBillXml, bool notifyNordeDor = true)
        {
            _log.Info("Handle WordBill");
            try
            {
                // Renames the element in place before WordBillList is built from it, so the model
                // receives a Precedents element even though the reader found it under the WordBill
                // name.
                wordBillXml.Name = "Precedents";
                _precedentRepo.SaveWordBillList(new WordBillList(wordBillXml), notifyNordeDor);
            }
            catch (Exception ex)
            {
                _log.Error(ex);
            }
        }

        private void HandleProviders(XElement providersXml)
        {
            _log.Info("Handle Providers");
            try
            {
                _matterTypeRepo.SaveProviderList(new ProviderList(providersXml));
                // Tick comes after the save, so a save that throws leaves Providers false and
                // Report logs it. The other ticking handlers follow the same order.
                Tick(AdminDataName.Providers);
            }
            catch (Exception ex) { _log.Error(ex); }
        }

        private void HandleCommentaries(XElement commentariesXml, bool notifyNordeDor = true)
        {
            _log.Info("Handle Commentaries");
            try
            {
                _commonRepo.SaveCommentaryList(new CommentaryList(commentariesXml), notifyNordeDor);
                Tick(AdminDataName.Commentaries);
            }
            catch (Exception ex) { _log.Error(ex); }
        }

        private void HandleCriticalDateSchemes(XElement criticalDateSchemesXml, bool notifyNordeDor = true)
        {
            _log.Info("Handle CriticalDateSchemes");
            try
            {
                _matterTypeRepo.SaveCriticalDateList(new CriticalDateList(criticalDateSchemesXml), notifyNordeDor);
                Tick(AdminDataName.CriticalDateSchemes);
            }
            catch (Exception ex) { _log.Error(ex); }
        }

        private void HandleFieldTranslations(XElement fieldTranslationsXml, bool notifyNordeDor = true)
        {
            _log.Info("Handle FieldTranslations");
            try
            {
                _commonRepo.SaveFieldTranslation(new FieldTranslation(fieldTranslationsXml), notifyNordeDor);
                Tick(AdminDataName.FieldTranslations);
            }
            catch (Exception ex) { _log.Error(ex); }
        }

        private void HandleInfoList(XElement infoListXml, bool notifyNordeDor = true)
        {
            _log.Info("Handle InfoList");
            try
            {
                // All Info children are saved before InfoList is ticked. If one throws, the
                // earlier ones stay saved, the rest are skipped and InfoList stays unticked.
                foreach (var infoXml in infoListXml.FindMany("Info"))
                {
                    _infoRepo.Save(new Info(infoXml), notifyNordeDor);
                }
                Tick(AdminDataName.InfoList);
            }
            catch (Exception ex) { _log.Error(ex); }
        }

        private void HandleLists(XElement listsXml, bool notifyNordeDor = true)
        {
            _log.Info("Handle Lists");
            try
            {
                _listRepo.SaveNamedItemList(new NamedItemList(listsXml), notifyNordeDor);
                Tick(AdminDataName.Lists);
            }
            catch (Exception ex) { _log.Error(ex); }
        }

        private void HandlePrecedents(XElement precedentsXml, bool notifyNordeDor = true)
        {
            _log.Info("Handle Precedents");
            try
            {
                _precedentRepo.SavePrecedentVersionSnapshot(new PrecedentVersionSnapshot(precedentsXml), notifyNordeDor);
                Tick(AdminDataName.Precedents);
            }
            catch (Exception ex) { _log.Error(ex); }
        }

        private void HandleSearchDefaultLocation(XElement searchDefaultLocationXml)
        {
            _log.Info("Handle SearchDefaultLocation");
            try
            {
                // The element handled here is the one named Mapping, the value of the
                // SearchDefaultLocation constant.
                _commonRepo.SaveSearchDefaultLocation(new SearchDefaultLocation(searchDefaultLocationXml));
                Tick(AdminDataName.SearchDefaultLocation);
            }
            catch (Exception ex) { _log.Error(ex); }
        }

        private void HandleSearchMapping(XElement searchMappingXml)
        {
            _log.Info("Handle SearchMapping");
            try
            {
                // The element handled here is the one named Request.
                _commonRepo.SaveSearchMapping(new SearchMapping(searchMappingXml));
                Tick(AdminDataName.SearchMapping);
            }
            catch (Exception ex) { _log.Error(ex); }
        }

        private void HandleInfotrackMapping(XElement infotrackMappingXml)
        {
            _log.Info("Handle InfotrackMapping");
            try
            {
                // InfotrackMapping has no tracker entry and is not ticked, so only an exception
                // logged here shows that it failed.
                _commonRepo.SaveInfotrackMapping(new InfotrackMapping(infotrackMappingXml));
            }
            catch (Exception ex) { _log.Error(ex); }
        }

        private void HandleSearchMenu(XElement searchMenuXml)
        {
            _log.Info("Handle SearchMenu");
            try
            {
                // The element handled here is the one named SearchDetails.
                _commonRepo.SaveSearchMenu(new SearchMenu(searchMenuXml));
                Tick(AdminDataName.SearchMenu);
            }
            catch (Exception ex) { _log.Error(ex); }
        }

        private void HandleSearchTermsConditions(XElement termsAndCond)
        {
            _log.Info("Handle SearchTermsConditions");
            try
            {
                _commonRepo.SaveSearchTermsConditions(new SearchTermsConditions(termsAndCond));
                Tick(AdminDataName.SearchTermsCond);
            }
            catch (Exception ex) { _log.Error(ex); }
        }

        private void HandleTables(XElement tablesXml, bool notifyNordeDor = true)
        {
            _log.Info("Handle Tables");
            try
            {
                _tableRepo.SaveTableList(new TableList(tablesXml), notifyNordeDor);
                Tick(AdminDataName.Tables);
            }
            catch (Exception ex) { _log.Error(ex); }
        }

        private void HandleBLFLMapping(XElement blflMappingXml, bool notifyNordeDor = true)
        {
            _log.Info("Handle BLFLMapping");
            try
            {
                // BLFLMapping is untracked as well, so Report never mentions it.
                _commonRepo.SaveBLFLMapping(new BLFLMapping(blflMappingXml), notifyNordeDor);
            }
            catch (Exception ex)
            {
                _log.Error(ex);
            }
        }
        
    }
}
