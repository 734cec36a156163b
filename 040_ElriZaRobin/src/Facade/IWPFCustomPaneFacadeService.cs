/*
 * Creates the insert-fields task pane as a Windows Forms UserControl, and reports whether a given
 * UserControl is a UCTemplateData.
 */
namespace ElriZa.Robin.Facade
{
    using System.Windows.Forms;

    using ElriZa.Robin.InsertFieldsPane;

    public interface IWPFCustomPaneFacadeService
    {
        bool IsUCTemplateData(UserControl userControl);

        UserControl CreateInsertFieldsTaskPane(InsertFieldsPaneInput InsertFieldsPaneInput);
    }
}
