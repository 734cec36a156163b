/*
 * Wraps a WPF UserControl in a WinForms control through a filling ElementHost, tagged with the
 * pane id.
 */
using System.Windows.Controls;
using System.Windows.Forms.Integration;

namespace ElriZa.Robin.TaskPane
{
  public partial class LeapTaskPane : System.Windows.Forms.UserControl
  {
    private UserControl _taskPane;

    /// <summary>
    /// Setting this replaces only the field; the host keeps showing the constructor's control.
    /// </summary>
    public UserControl TaskPane { get => _taskPane; set =>_taskPane =value; }

    public LeapTaskPane(UserControl wpfUserControl,string paneId)
    {
      _taskPane = wpfUserControl;

      ElementHost childHost = new ElementHost();
      childHost.Child = _taskPane;
      Controls.Add(childHost);
      childHost.Dock = System.Windows.Forms.DockStyle.Fill;
      Tag = paneId;
     }

    public UserControl WpfUserControl { get; set; }

    public void AddUserControl()
    {
     
    } 
  }
}
