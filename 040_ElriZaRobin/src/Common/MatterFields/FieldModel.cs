/*
 * One node type serves the display tree for groups, fields and array columns alike, and ItemType
 * tells them apart by holding one of the three constants. Only Children and IsExpanded raise
 * change notifications through Prism's SetProperty, so replacing either one updates a bound view,
 * while the other properties change without notification.
 */
using ElriZa.Services.Contracts;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using Prism.Mvvm;

namespace ElriZa.Robin.Common.MatterFields
{
    public class FieldModel : BindableBase
    {
        public const string ITEMTYPE_GROUP = "Group";
        public const string ITEMTYPE_FIELD = "Field";
        public const string ITEMTYPE_COLUMN = "Column";
        public string ItemType { get; set; }

        public FieldModel Parent { get; set; }

        public string Name { get; set; }

        public string Description { get; set; }

        public bool IsHiddenField { get; set; }

        public IAlbeRel SourceAlbeRel { get; set; }

        public ObservableCollection<FieldModel> Children 
        {
            get { return _Children; }
            set { SetProperty(ref _Children, value); }
        }

        private bool _isExpanded;
        public bool IsExpanded 
        {
            get {return _isExpanded;}
            set { SetProperty(ref _isExpanded, value);}
        }

        public List<FieldTag> Tags { get; set; } = new List<FieldTag>();

        /// <summary>
        /// Created at construction so converters can add children right away without creating the
        /// collection first.
        /// </summary>
        private ObservableCollection<FieldModel> _Children = new ObservableCollection<FieldModel>();
    }
}
