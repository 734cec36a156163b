/*
 * Folder tree node for data binding. IsSelected and IsExpanded raise PropertyChanged on every set,
 * even when the value is unchanged; the other properties never notify. Folders holds the child
 * nodes.
 */
using System.Collections.Generic;
using System.ComponentModel;
using System.Runtime.CompilerServices;

namespace ElriZa.Services.Contracts.Model
{
    public class MatterFolderInfo : INotifyPropertyChanged
    {
        private bool isSelected;
        private bool isExpanded;

        public void OnPropertyChanged([CallerMemberName] string propertyName = null)
        {
            PropertyChanged(this, new PropertyChangedEventArgs(propertyName));
        }

        /// <summary>
        /// Starting with an empty delegate lets OnPropertyChanged invoke the event without a null
        /// check when nobody has subscribed.
        /// </summary>
        public event PropertyChangedEventHandler PropertyChanged = delegate { };

        public string FolderName { get; set; }

        public string FolderId { get; set; }

        public bool IsSelected
        {
            get
            {
                return isSelected;
            }

            set
            {
                isSelected = value;
                OnPropertyChanged("IsSelected");
            }
        }

        public bool IsExpanded
        {
            get
            {
                return isExpanded;
            }

            set
            {
                isExpanded = value;
                OnPropertyChanged("IsExpanded");
            }
        }

        public IList<MatterFolderInfo> Folders { get; set; }

        public IEnumerable<string> Documents { get; set; }
    }
}
