/*
 * View-model node for one field in the field tree, holding its property nodes as children.
 * AddNewProperty and DeleteProperty change Children and then rewrite the field's schema properties
 * from the child names, so SourceFieldInfoInstance and its Schema must be set first. Child names
 * are kept unique with ParameterNaming.MakeNameUnique.
 */
using ElriZa.Content.Models;
using ElriZa.Robin.Common.Localisation;
using ElriZa.Robin.Common.MatterFields;
using ElriZa.Services.Utils;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Runtime.CompilerServices;


namespace ElriZa.Robin.Common.FieldInfoList
{
    public class FieldInfoTreeNode : Prism.Mvvm.BindableBase
    {
        private string _name;
        private string _description;
        /// <summary>
        /// Starts empty rather than null, so Tags can be read before anything is assigned.
        /// </summary>
        private List<FieldTag> _tags = new List<FieldTag>();
        private bool _isExpanded;
        /// <summary>
        /// Children starts as an empty collection, so AddNewProperty works on a freshly created
        /// node.
        /// </summary>
        private ObservableCollection<FieldPropertyTreeNode> _children = new ObservableCollection<FieldPropertyTreeNode>();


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

        public string Description
        {
            get
            {
                return this._description;
            }
            set
            {
                base.SetProperty(ref this._description, value, "Description");
            }
        }

        public List<FieldTag> Tags
        {
            get
            {
                return this._tags;
            }
            set
            {
                base.SetProperty<List<FieldTag>>(ref this._tags, value, "Tags");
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

        public ObservableCollection<FieldPropertyTreeNode> Children
        {
            get
            {
                return this._children;
            }
            set
            {
                base.SetProperty<ObservableCollection<FieldPropertyTreeNode>>(ref this._children, value, "Children");
            }
        }

        public FieldInfo SourceFieldInfoInstance
        {
            get;
            set;
        }

        public FieldPropertyTreeNode AddNewProperty(string Name = "")
        {
            // Blank or whitespace names fall back to a localised default, which is then made
            // unique like any other name.
            if (string.IsNullOrWhiteSpace(Name))
            {
                Name = LocalisationUtils.GetResource("fieldInfoTreeNode_DefaultPropertyName_Label");
            }
            FieldPropertyTreeNode fieldPropertyTreeNode = this.CreateNewFieldProperty(Name);
            this.Children.Add(fieldPropertyTreeNode);
            this.UpdateSourceProperties();
            return fieldPropertyTreeNode;
        }

        public void DeleteProperty(FieldPropertyTreeNode fieldPropertyNode)
        {
            // Removing a node that is not a child changes nothing, but the schema list is still
            // rebuilt.
            this.Children.Remove(fieldPropertyNode);
            this.UpdateSourceProperties();
        }

        private FieldPropertyTreeNode CreateNewFieldProperty(string Name)
        {
            // Only the current children's names are compared, so uniqueness holds within this
            // field, not across fields.
            List<string> existingNames = this.Children.Select((FieldPropertyTreeNode a) => a.Name).ToList<string>();
            string uniqueNameFromExisting = ParameterNaming.MakeNameUnique(Name, existingNames);
            return new FieldPropertyTreeNode
            {
                Name = uniqueNameFromExisting,
                SourcePropertyInstance = new ObjectProperty(uniqueNameFromExisting),
                Parent = this
            };
        }

        public void UpdateSourceProperties()
        {
            // The whole list is replaced with fresh ObjectProperty objects built from the child
            // names, not with each child's SourcePropertyInstance.
            this.SourceFieldInfoInstance.Schema.Properties = this.GetPropertiesFromFieldNode();
        }

        public void ClearChildren()
        {
            // Replaces the collection without touching the schema, whose properties stay as they
            // were until UpdateSourceProperties runs.
            this.Children = new ObservableCollection<FieldPropertyTreeNode>();
        }

        private List<ObjectProperty> GetPropertiesFromFieldNode()
        {
            return (from a in this.Children
                    select new ObjectProperty(a.Name)).ToList<ObjectProperty>();
        }

        /// <summary>
        /// Lets other code in the same assembly raise PropertyChanged for this node's properties.
        /// </summary>
        internal void NotifyPropertyChanged(string propertyName)
        {
            this.RaisePropertyChanged(propertyName);
        }
    }
}
