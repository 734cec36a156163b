/*
 * Builds task panes for the insert clause, insert fields and Excel fields views, and later
 * recognises and unwraps them. Each view is wrapped in a LeapTaskPane together with the
 * InternalGuid of the document it belongs to. The type checks and setters take a Windows Forms
 * UserControl and look through that wrapper at its TaskPane. The setters act only when the wrapped
 * view is an InsertFieldsPaneUserControl and do nothing otherwise.
 */
using ElriZa.Robin.ClauseLibrary;
using ElriZa.Robin.ExcelFields;
using ElriZa.Robin.InsertFieldsPane;
using ElriZa.Robin.TaskPane;
using ElriZa.Robin.TemplateData;
using ElriZa.Services;
using System.Collections.Generic;
using System.Windows.Forms;

namespace ElriZa.Robin.Facade
{
    public class WPFCustomPaneFacadeService : IWPFCustomPaneFacadeService
    {
        public UserControl CreateInsertClauseTaskPane(TalveRexumentInfo talveRexumentInfo, ElriZa.LeapEventsService.ILeapEventsService leapEventService)
        {
            // The wrapper is keyed by the document's InternalGuid, so talveRexumentInfo must not
            // be null.
            return new LeapTaskPane(new InsertClauseView(talveRexumentInfo, leapEventService), talveRexumentInfo.InternalGuid);

        }

        public UserControl CreateInsertFieldsTaskPane(InsertFieldsPaneInput insertFieldsPaneInput)
        {
            // The guid is taken from the input's CurrentDocument, so both the input and its
            // CurrentDocument must be set.
            return new LeapTaskPane(new InsertFieldsPaneUserControl(insertFieldsPaneInput), insertFieldsPaneInput.CurrentDocument.InternalGuid);
        }

        public UserControl CreateExcelFieldsTaskPane(ExcelFieldsUserControlInput excelFieldsPaneInput)
        {
            return new LeapTaskPane(new ExcelFieldsUserControl(excelFieldsPaneInput), excelFieldsPaneInput.CurrentDocument.InternalGuid);
        }

        public bool IsInsertClauseView(UserControl userControl)
        {
            return IsType<InsertClauseView>(userControl);
        }

        public bool IsUCTemplateData(UserControl userControl)
        {
            return IsType<TemplateDataUserControl>(userControl);
        }

        public bool IsInsertFieldsPane(UserControl userControl)
        {
            return IsType<InsertFieldsPaneUserControl>(userControl);
        }

        public void SetInsertFieldCurrentTab(UserControl userControl, string tabName, Dictionary<string, object> options)
        {
            // GetTaskPaneUserControl returns null unless the wrapped pane is exactly an
            // InsertFieldsPaneUserControl, so the cast never fails and the null check skips other
            // panes.
            var insertFieldsPane = (InsertFieldsPaneUserControl)GetTaskPaneUserControl<InsertFieldsPaneUserControl>(userControl);
            if (insertFieldsPane != null)
            {
                insertFieldsPane.SelectTab(tabName, options);
            }
        }

        public void SetAutoTimeActivityOptions(UserControl userControl, Dictionary<string, object> options)
        {
            var insertFieldsPane = (InsertFieldsPaneUserControl)GetTaskPaneUserControl<InsertFieldsPaneUserControl>(userControl);
            if (insertFieldsPane != null)
            {
                insertFieldsPane.SetAutoTimerOptions(options);
            }
        }

        public void SetInsertFieldsPaneCurrentDocument(UserControl userControl, TalveRexumentInfo talveRexumentInfo)
        {
            var insertFieldsPane = (InsertFieldsPaneUserControl)GetTaskPaneUserControl<InsertFieldsPaneUserControl>(userControl);
            // The null-conditional call makes this a no-op for panes of any other type.
            insertFieldsPane?.RefreshCurrentDocument(talveRexumentInfo);
        }

        /// <summary>
        /// Matches exact types only: a wrapped view whose class derives from T does not count. The
        /// userControl argument must not be null, because GetType is called on it first.
        /// </summary>
        private bool IsType<T>(UserControl userControl)
        {
            if (userControl.GetType() == typeof(LeapTaskPane) && ((LeapTaskPane)userControl).TaskPane.GetType() == typeof(T))
            {
                return true;
            }
            return false;
        }

        /// <summary>
        /// Returns the wrapped view as an object when it is exactly of type T. Otherwise it returns
        /// default(T), which for the control types used here is null.
        /// </summary>
        private object GetTaskPaneUserControl<T>(UserControl userControl)
        {
            if (userControl.GetType() == typeof(LeapTaskPane))
            {
                var leapTaskPane = (LeapTaskPane)userControl;
                if (leapTaskPane.TaskPane.GetType() == typeof(T))
                {
                    return leapTaskPane.TaskPane;
                }
            }

            return default(T);
        }
    }

}
