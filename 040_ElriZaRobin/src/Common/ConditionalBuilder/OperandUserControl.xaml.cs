/*
 * Code-behind for the operand control; it only loads its XAML layout.
 */
using System.Windows;
using System.Windows.Controls;
using ElriZa.Content.Models;
using ElriZa.Robin.Facade;
using ElriZa.Robin.Utility;
using Prism.Events;
using Prism.Mvvm;

namespace ElriZa.Robin.Common.ConditionalBuilder
{
    /// <summary>
    /// Interaction logic for OperandUserControl.xaml
    /// </summary>
    public partial class OperandUserControl : UserControl
    {
        public OperandUserControl()
        {
            InitializeComponent();
        }
    }
}
