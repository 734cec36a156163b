/*
 * Wraps a single card for the selection tree, adding a checkable IsSelected flag. The flag raises
 * PropertyChanged so bound views update when the view model ticks or clears a card.
 */
using ElriZa.Services.Contracts;
using ElriZa.Services.Contracts.Models;
using System;
using System.ComponentModel;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Controls;

namespace ElriZa.Robin.CarbonCopy.Models
{
    public class CCCardInfo : CardInfo, INotifyPropertyChanged
    {
        private bool _isSelected;
        private Type _objectType;

        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// CallerMemberName supplies the calling property's name, so a call from IsSelected raises
        /// the event for "IsSelected". If there are no subscribers, nothing happens.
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
            // Raises a notification on every assignment, even when the value is unchanged.
            set
            {
                this._isSelected = value;
                NotifyPropertyChanged();
            }
        }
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
