/*
 * View-model node for a named group in the field tree, holding field nodes as children plus an
 * expansion flag. Its setters notify bindings whenever a value changes.
 */
using System.Collections.ObjectModel;

namespace ElriZa.Robin.Common.FieldInfoList
{
    public class GroupTreeNode : Prism.Mvvm.BindableBase
    {
        private string _name;
        private ObservableCollection<FieldInfoTreeNode> _children = new ObservableCollection<FieldInfoTreeNode>();
        private bool _isExpanded;

        public string Name
        {
            get
            {
                return this._name;
            }
            set
            {
                base.SetProperty(ref this._name, value, "Name");
            }
        }

        public ObservableCollection<FieldInfoTreeNode> Children
        {
            get
            {
                return this._children;
            }
            set
            {
                // Replacing the collection raises a Children change, while editing the existing
                // collection raises only collection events.
                base.SetProperty<ObservableCollection<FieldInfoTreeNode>>(ref this._children, value, "Children");
            }
        }

        public bool IsExpanded
        {
            get
            {
                return this._isExpanded;
            }
            set
            {
                base.SetProperty(ref this._isExpanded, value, "IsExpanded");
            }
        }
    }
}
