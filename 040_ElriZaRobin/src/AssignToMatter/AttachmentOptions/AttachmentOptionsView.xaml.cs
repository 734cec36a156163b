/*
 * Code-behind for the attachment options user control; it only builds the XAML-defined content.
 */
using System.Windows.Controls;

namespace ElriZa.Robin.AssignToMatter.AttachmentOptions
{
    /// <summary>
    /// Interaction logic for AttachmentOptionsView.xaml
    /// </summary>
    public partial class AttachmentOptionsView : UserControl
    {
        public AttachmentOptionsView()
        {
            InitializeComponent();
        }
    }
}
