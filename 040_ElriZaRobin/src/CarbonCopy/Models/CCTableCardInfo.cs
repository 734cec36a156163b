/*
 * Wraps a table node for the selection tree, carrying its child cards as selectable models and a
 * checkable IsSelected flag. The flag raises PropertyChanged so bound views see tick changes.
 */
using ElriZa.Services.Contracts.Models;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Runtime.CompilerServices;

namespace ElriZa.Robin.CarbonCopy.Models
{
    public class CCTableCardInfo : TableCardInfo, INotifyPropertyChanged
    {
        private bool _isSelected;
        private Type _objectType;

        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// CallerMemberName fills in the calling property's name; without subscribers, the call
        /// does nothing.
        /// </summary>
        private void NotifyPropertyChanged([CallerMemberName] string propertyName = "")
        {
            if (PropertyChanged != null)
            {
                PropertyChanged(this, new PropertyChangedEventArgs(propertyName));
            }
            return;
        }

        public bool IsSelected
        {
            get
            {
                return this._isSelected;
            }
            // Raises a notification on every assignment, including assignments of the same value.
            set
            {
                this._isSelected = value;
                NotifyPropertyChanged();
            }
        }

        /// <summary>
        /// Filled by the view model's Init from this table's CardInfoList. The view model also sets
        /// IsSelected to true only when all of these cards are checked.
        /// </summary>
        public List<CCCardInfo> CCCardInfoList { get; set; }

        public Type ObjectType
        {
            get
            {
                return this.GetType();
            }
            set
            {
                this._objectType = value;
                NotifyPropertyChanged();
            }
        }
    }
}
