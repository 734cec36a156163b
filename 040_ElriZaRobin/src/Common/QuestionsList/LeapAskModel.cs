/*
 * A view-model node for a tree of asks and ask groups. GroupedAsks holds the child nodes and
 * Parent links back up the tree. Only Name, GroupedAsks and IsExpanded raise change notifications
 * through SetProperty. The other properties are plain auto-properties, so the UI does not see
 * later changes to them.
 */
using Prism.Mvvm;
using System.Collections.ObjectModel;

namespace ElriZa.Robin.Common.QuestionsList
{
    public class LeapAskModel : BindableBase
    {
        private string _name;
        private ObservableCollection<LeapAskModel> _groupedAsks;
        private bool _isExpanded;

        public string Id { get; set; }

        public string Name
        {
            get { return _name; }
            set { this.SetProperty(ref _name, value); }
        }

        public string TypeName { get; set; }

        public ObservableCollection<LeapAskModel> GroupedAsks
        {
            get { return _groupedAsks; }
            // Replacing the whole collection raises a notification; adding or removing children is
            // reported by the ObservableCollection itself.
            set { this.SetProperty(ref _groupedAsks, value); }
        }

        public string GroupId { get; set; }
        public LeapAskModel Parent { get; set; }

        public Content.Models.LeapAsk SourceLeapAsk { get; set; }

        public Content.Models.LeapAskGroup SourceLeapAskGroup { get; set; }

        public bool IsExpanded
        {
            get { return _isExpanded; }
            set { this.SetProperty(ref _isExpanded, value); }
        }

        public bool IsHighlighted { get; set; }

        /// <summary>
        /// Starts true, so new nodes are visible until something sets it to false.
        /// </summary>
        public bool Visible { get; set; } = true;
    }
}
