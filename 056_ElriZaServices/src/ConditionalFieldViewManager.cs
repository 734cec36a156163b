/*
 * Tracks the one conditional field being edited and switches its rich-text content control between
 * two looks. The normal look is a bounding box titled with the field name in automatic color; the
 * edit look shows tags titled with the test string in the tag color. InitData loads a field's
 * state, UpdateConditionalFieldTestString and the EditView setter redraw the control, and
 * EndEditing redraws it as normal before clearing the state. ResetConditionalFieldView works from
 * the document's stored conditional fields instead of this state, and restores the normal look on
 * a control found in the document.
 */
using ElriZa.Content.Interop;
using ElriZa.Content.Repository;
using ElriZa.Services.Contracts;
using ElriZa.Services.Logging;
using System;
using ElriZa.Content.Models;
using ElriZa.Content.Contracts;
using Microsoft.Office.Interop.Word;

namespace ElriZa.Services
{
    public partial class ConditionalFieldViewManager : IConditionalFieldViewManager
    {
        private readonly ILogger _logger;
        private string _currentConditionalFieldName;
        private ContentControl _currentContentControl;
        private WdColor _tagColor;
        private string _currentConditionalTestString;
        private string _currentConditionalFieldId;
        private bool _editView;

        public ConditionalFieldViewManager()
        {
            _logger = LoggerFactory.Create<ConditionalFieldViewManager>();
        }

        public void InitData(string id, string name, string test, WdColor tagColor,
            ContentControl contentControl, IWordDocumentProvider wordDocumentProvider)
        {
            // State is replaced only when a different id arrives. A repeat call with the current
            // id is ignored, along with any new control, test string or provider passed with it.
            if (_currentConditionalFieldId != id)
            {
                _currentConditionalFieldId = id;
                _currentConditionalFieldName = name;
                _currentContentControl = contentControl;
                _currentConditionalTestString = test;
                _tagColor = tagColor;
                // A newly loaded field starts in normal mode, but the control is not redrawn until
                // EditView is set.
                _editView = false;
                _wordDocumentProvider = wordDocumentProvider;
            }
        }

        public string CurrentConditionalFieldId
        {
            get => _currentConditionalFieldId;
            set => _currentConditionalFieldId = value;
        }

        public bool EditView
        {
            get { return _editView; }
            // Every assignment redraws the control, even when the value is unchanged.
            set
            {
                _editView = value;

                if (_editView)
                {
                    SetToEditView();
                }
                else
                {
                    SetToNormalView();
                }
            }
        }

        public void UpdateConditionalFieldTestString(string testString, WdColor tagColor)
        {
            //testString may contain a zero-width space in place of an empty string to trick
            //word into providing a highlight color...
            _tagColor = tagColor;
            _currentConditionalTestString = testString;
            // A null or empty test string switches the control back to the normal look. Any other
            // value, including the zero-width space, shows the tag view.
            EditView = !String.IsNullOrEmpty(_currentConditionalTestString);
        }

        public void EndEditing(string newName = "")
        {
            // The new name is stored before EditView is cleared, so SetToNormalView titles the
            // control with it; the state is emptied only afterwards.
            if (!String.IsNullOrEmpty(newName))
                _currentConditionalFieldName = newName;
            EditView = false;
            _currentConditionalFieldId = String.Empty;
            _currentConditionalFieldName = String.Empty;
            _currentConditionalTestString = String.Empty;
            _tagColor = WdColor.wdColorAutomatic;
            _currentContentControl = null;
        }

        public void ResetConditionalFieldView(IWordDocumentProvider wordDocumentProvider)
        {
            var dataStore = new WordDocumentDataStore(wordDocumentProvider.WordDocument);
            // Only documents whose data store holds conditional-field elements are scanned.
            if (dataStore.HasElements(XmlConverterFactory.LeapConditionalFieldsConfig.XmlNameSpace))
            {
                //query for all content controls. if any are tagged as conditionals (between sessions all conditional
                //fields are normal regardless of how they are saved in the document) and current session fields are known.
                var cclist = ContentControlUtils.GetAllLEAPConditionalFieldContentControls(wordDocumentProvider.WordDocument);
                foreach (ContentControl cc in cclist)
                {
                    // A control is changed only if it is rich text, is not already shown as a
                    // bounding box, and has a tag that resolves to a stored field.
                    if (cc.Type == WdContentControlType.wdContentControlRichText && cc.Appearance != WdContentControlAppearance.wdContentControlBoundingBox)
                    {
                        LeapConditionalField conditionalField = GetConditionalField(dataStore, cc.Tag);
                        if (conditionalField != null)
                        {
                            cc.Appearance = WdContentControlAppearance.wdContentControlBoundingBox;
                            cc.Title = conditionalField.Name;
                            cc.Color = WdColor.wdColorAutomatic;
                            return;
                        }
                    }
                }
            }
        }

        private LeapConditionalField GetConditionalField(IDataStore dataStore, string tag)
        {
            EntityRepository<LeapConditionalField, IDataStore> repository =
                new EntityRepository<LeapConditionalField, IDataStore>(
                XmlConverterFactory.GetXmlConverter<LeapConditionalField>(),
                dataStore);

            // A tag such as "LEAPConditionalField-abc" gives the id "abc", which is then looked up
            // among the stored conditional fields.
            string confieldId = tag.Replace("LEAPConditionalField-", String.Empty);
            return repository.Get(confieldId);
        }

        private void SetToNormalView()
        {
            try
            {
                if (_currentContentControl != null)
                {
                    _currentContentControl.Appearance = WdContentControlAppearance.wdContentControlBoundingBox;
                    _currentContentControl.Title = _currentConditionalFieldName;
                    _currentContentControl.Color = WdColor.wdColorAutomatic;
                }
            }
            catch (Exception ex)
            {
                // Failures while redrawing are logged and not passed on to the caller; the same
                // holds in SetToEditView.
                _logger.Error(ex);
            }
        }

        private void SetToEditView()
        {
            try
            {
                if (_currentContentControl != null)
                {
                    _currentContentControl.Appearance = WdContentControlAppearance.wdContentControlTags;
                    _currentContentControl.Title = _currentConditionalTestString;
                    _currentContentControl.Color = _tagColor;
                    // When the control holds only the zero-width space, its placeholder text is
                    // set to empty. If forms design mode is on, it is toggled off around that call
                    // and back on afterwards, leaving the mode as it was.
                    if (_currentContentControl.Range.Text != null && _currentContentControl.Range.Text.Equals("\u200B"))
                    {
                        bool formsDesign = _wordDocumentProvider.WordDocument.FormsDesign;
                        if (formsDesign)
                        {
                            _wordDocumentProvider.WordDocument.ToggleFormsDesign();
                        }

                        _currentContentControl.SetPlaceholderText(null, null, string.Empty);

                        if (formsDesign)
                        {
                            _wordDocumentProvider.WordDocument.ToggleFormsDesign();
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                _logger.Error(ex);
            }
        }
    }
}
