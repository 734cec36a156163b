/*
 * A bindable property node under a FieldInfoTreeNode, with a Mode of "readonly" or "edit".
 * BeginEdit saves the name in OldName, and EndEdit or CancelEdit then commits or restores it.
 * ValidatePropertyName enforces the naming rules against the node's siblings.
 */
using System;
using System.Linq;
using ElriZa.Content.Models;
using ElriZa.Robin.Common.Localisation;
using ElriZa.Services.Logging;
using ElriZa.Services.Utils;
using Prism.Mvvm;

namespace ElriZa.Robin.Common.FieldInfoList
{
    public class FieldPropertyTreeNode : BindableBase
    {
        private readonly ILogger _logger;

        private string _mode = "readonly";

        public FieldPropertyTreeNode()
        {
            _logger = LoggerFactory.Create<FieldPropertyTreeNode>();
        }

        private string _name;
        public string Name
        {
            get => _name;
            set => SetProperty(ref _name, value);
        }

        public string Mode
        {
            get => _mode;
            set => SetProperty(ref _mode, value);
        }

        private FieldInfoTreeNode _parent;
        public FieldInfoTreeNode Parent
        {
            get => _parent;
            set => SetProperty(ref _parent, value);
        }
        public ObjectProperty SourcePropertyInstance { get; set; }
        public string OldName;

        public void BeginEdit()
        {
            OldName = Name;
        }

        /// <summary>
        /// Returns true only for a real rename from a non-empty old name. If validation or the
        /// update fails, the old name is put back, the error is logged and shown, and false is
        /// returned.
        /// </summary>
        public bool EndEdit()
        {
            if (!string.IsNullOrEmpty(OldName) && Name != OldName)
            {
                try
                {
                    ValidatePropertyName();
                    Parent.UpdateSourceProperties();
                    return true;
                }
                catch (Exception ex)
                {
                    Name = OldName;
                    _logger.Error(ex);
                    ErrorHandlerUtils.ShowUnexpectedError(ex, "LEAP");
                }
            }
            return false;
        }

        public void CancelEdit()
        {
            Name = OldName;
        }

        /// <summary>
        /// Throws for an empty name, a name containing a space, or a name used by another child of
        /// the same parent. Example: with siblings "id" and "total", renaming to "total" fails.
        /// Keeping its own name passes because this node is excluded by reference.
        /// </summary>
        public void ValidatePropertyName()
        {
            var list = Parent.Children
                .Where(a => a != this)
                .Select(a => a.Name).ToList();

            if (Name.Length == 0)
            {
                throw new ApplicationException(LocalisationUtils.GetResource("messageBox_PropertyBlank_Error"));
            }
            if (Name.Contains(" "))
            {
                throw new ApplicationException(LocalisationUtils.GetResource("messageBox_PropertyNameWithSpaces_Error"));
            }
            if (list.Contains(Name))
            {
                throw new ApplicationException(LocalisationUtils.GetResource("messageBox_DuplicatedPropertyName_Error"));
            }
        }
    }
}
