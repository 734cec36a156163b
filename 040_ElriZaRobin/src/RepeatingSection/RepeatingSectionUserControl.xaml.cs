/*
 * Code-behind for a WPF user control that turns clicks, key presses and tree events into calls on
 * a RepeatingSectionUserControlViewModel, which each handler reads from DataContext. Several trees
 * and a JS-paths panel feed it. Selection changes request a preview, double-clicks and menu items
 * insert a section or find a field in the document, and property edits are saved through
 * SaveFieldPropertiesCommand. In-place renaming of a FieldPropertyTreeNode spans three handlers:
 * StartEditingProperty opens the edit, PreviewKeyDown records whether Escape ended it, and
 * LostFocus then commits or reverts. The cancelEdit field carries that choice between the key
 * handler and the focus handler.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using ElriZa.Content.Contracts.Models;
using ElriZa.Robin.Common.CustomMessageBox;
using ElriZa.Robin.Common.FieldInfoList;
using ElriZa.Robin.Common.Localisation;
using ElriZa.Robin.Common.MatterFields;
using ElriZa.Robin.CustomTreeListView;
using ElriZa.Robin.Utility;
using ElriZa.Services.Logging;
using ElriZa.Services.Utils;

namespace ElriZa.Robin.RepeatingSection
{
    public partial class RepeatingSectionUserControl : UserControl
    {
        /// <summary>
        /// Compared exactly against FieldModel.ItemType when the JS-paths context menu opens. Only
        /// items whose type equals this text turn the find-in-document option on.
        /// </summary>
        private const string ITEMTYPE_FIELD = "Field";

        /// <summary>
        /// Created in the constructor and used only to record exceptions thrown while a property
        /// name is validated.
        /// </summary>
        private readonly ILogger _logger;

        public RepeatingSectionUserControl()
        {
            InitializeComponent();
            // The cmJSPaths menu gets the DataContext value held right after InitializeComponent.
            // This is a one-time assignment, not a binding, so a DataContext set later is not
            // passed to the menu by this code.
            _logger = LoggerFactory.Create<RepeatingSectionUserControl>();
            (FindResource("cmJSPaths") as ContextMenu).DataContext = DataContext;
        }

        /// <summary>
        /// Set by PreviewKeyDown and read by LostFocus to choose CancelEdit over EndEdit. It is
        /// reset to false both when an edit starts and after each LostFocus, so an Escape in one
        /// edit never affects the next.
        /// </summary>
        private bool cancelEdit;

        /// <summary>
        /// Ends an in-place edit on Tab, Enter or Escape; all other keys pass through untouched.
        /// Escape only records the cancel and leaves edit mode; the actual revert and any save
        /// happen in editingTextBox_LostFocus.
        /// </summary>
        private void editingTextBox_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            TextBox editingTextBox = sender as TextBox;
            if (editingTextBox != null)
            {
                FieldPropertyTreeNode nodeInEdit = editingTextBox.DataContext as FieldPropertyTreeNode;
                if (nodeInEdit != null)
                {
                    // Intrestested Key Escape or Return or Tab.
                    if (e.Key == Key.Tab || e.Key == Key.Enter || e.Key == Key.Escape)
                    {
                        // The flag is written before branching, so a non-Escape key clears any
                        // earlier Escape in the same edit.
                        cancelEdit = e.Key == Key.Escape;
                        if (cancelEdit)
                        {
                            nodeInEdit.Mode = "readonly";

                        }
                        else
                        {
                            try
                            {
                                // If validation throws, Mode stays in edit and the key is marked
                                // handled. Tab and Enter then don't reach the TextBox or move
                                // focus, so the user stays in the editor to correct the name after
                                // the error is logged and shown.
                                nodeInEdit.ValidatePropertyName();
                                nodeInEdit.Mode = "readonly";
                            }
                            catch (Exception ex)
                            {
                                e.Handled = true;
                                _logger.Error(ex);
                                ErrorHandlerUtils.ShowUnexpectedError(ex);
                            }

                        }
                    }
                }
            }
        }

        /// <summary>
        /// Marks the double-click handled inside the editor, so handlers further up the element
        /// tree that don't ask for handled events won't react to it.
        /// </summary>
        private void editingTextBox_MouseDoubleClick(object sender, MouseButtonEventArgs e)
        {
            e.Handled = true;
        }

        /// <summary>
        /// Selecting all text on load means the first keystroke replaces the current name rather
        /// than appending to it.
        /// </summary>
        private void editingTextBox_Loaded(object sender, RoutedEventArgs e)
        {
            TextBox editingTextBox = sender as TextBox;
            if (editingTextBox != null)
            {
                editingTextBox.SelectAll();
            }
        }

        /// <summary>
        /// Commits or reverts the edit when the editor loses focus, but only when the TextBox's
        /// data is a FieldPropertyTreeNode and the view model is present. Otherwise the node is
        /// left as it is.
        /// </summary>
        private void editingTextBox_LostFocus(object sender, RoutedEventArgs e)
        {
            TextBox editingTextBox = sender as TextBox;
            if (editingTextBox != null)
            {
                FieldPropertyTreeNode nodeInEdit = editingTextBox.DataContext as FieldPropertyTreeNode;
                if (nodeInEdit != null)
                {
                    RepeatingSectionUserControlViewModel viewModel = this.DataContext as RepeatingSectionUserControlViewModel;
                    if (viewModel != null)
                    {
                        if (cancelEdit)
                        {
                            nodeInEdit.CancelEdit();
                        }
                        else
                        {
                            // Saves only when EndEdit reports true; a false result leaves the
                            // stored properties as they were, but the node still returns to
                            // readonly below.
                            if (nodeInEdit.EndEdit())
                            {
                                viewModel.SaveFieldPropertiesCommand.Execute(nodeInEdit);
                            }
                        }
                        // Runs on both paths, so the flag starts clean for the next edit and the
                        // node always leaves edit mode here.
                        cancelEdit = false;
                        nodeInEdit.Mode = "readonly";
                    }
                }
            }
        }

        /// <summary>
        /// Adds a property under the clicked field. The parent is expanded so the new row is
        /// visible. A property with an empty name is created and saved at once, then opened for
        /// renaming, so the chosen name is saved a second time when the editor loses focus.
        /// </summary>
        private void addProperty_Click(object sender, RoutedEventArgs e)
        {
            MenuItem menuItem = sender as MenuItem;
            if (menuItem != null)
            {
                FieldInfoTreeNode parentNode = menuItem.DataContext as FieldInfoTreeNode;
                if (parentNode != null)
                {
                    RepeatingSectionUserControlViewModel viewModel = this.DataContext as RepeatingSectionUserControlViewModel;
                    if (viewModel != null)
                    {
                        parentNode.IsExpanded = true;
                        FieldPropertyTreeNode newProperty = parentNode.AddNewProperty(string.Empty);

                        viewModel.SaveFieldPropertiesCommand.Execute(newProperty);

                        // Edit in-place
                        StartEditingProperty(newProperty);
                    }
                }
            }
        }

        /// <summary>
        /// Hands the clicked field to AutoDetectColumnsOfCalculatedField with the flag set to true.
        /// The view model does the work, and nothing happens when it is absent.
        /// </summary>
        private void autoProperty_Click(object sender, RoutedEventArgs e)
        {
            MenuItem menuItem = sender as MenuItem;
            if (menuItem != null)
            {
                FieldInfoTreeNode parentNode = menuItem.DataContext as FieldInfoTreeNode;
                if (parentNode != null)
                {
                    RepeatingSectionUserControlViewModel viewModel = this.DataContext as RepeatingSectionUserControlViewModel;
                    viewModel?.AutoDetectColumnsOfCalculatedField(parentNode, true);
                }
            }
        }

        /// <summary>
        /// Inserts a calculated-field section for the clicked property, identified by its parent's
        /// SourceFieldInfoInstance and its own Name. This is the same call
        /// calculatedFieldsTree_OnFieldDoubleClick makes.
        /// </summary>
        private void insertProperty_Click(object sender, RoutedEventArgs e)
        {
            MenuItem menuItem = sender as MenuItem;
            if (menuItem != null)
            {
                FieldPropertyTreeNode propertyNode = menuItem.DataContext as FieldPropertyTreeNode;
                if (propertyNode != null)
                {
                    RepeatingSectionUserControlViewModel viewModel = this.DataContext as RepeatingSectionUserControlViewModel;
                    if (viewModel != null)
                    {
                        viewModel.InsertCalculatedFieldRepeatingSection(propertyNode.Parent.SourceFieldInfoInstance, propertyNode.Name);
                    }
                }
            }
        }

        /// <summary>
        /// Renaming reuses StartEditingProperty; unlike the other menu handlers it needs no view
        /// model until LostFocus saves.
        /// </summary>
        private void renameProperty_Click(object sender, RoutedEventArgs e)
        {
            MenuItem menuItem = sender as MenuItem;
            if (menuItem != null)
            {
                FieldPropertyTreeNode propertyNode = menuItem.DataContext as FieldPropertyTreeNode;
                if (propertyNode != null)
                {
                    StartEditingProperty(propertyNode);
                }
            }
        }

        /// <summary>
        /// Deletes a property only after a Yes in a Yes/No warning box whose text comes from
        /// localised resources. The node is removed from its parent before the save runs, and the
        /// removed node itself is passed to SaveFieldPropertiesCommand.
        /// </summary>
        private void deleteProperty_Click(object sender, RoutedEventArgs e)
        {
            MenuItem menuItem = sender as MenuItem;
            if (menuItem != null)
            {
                FieldPropertyTreeNode propertyNode = menuItem.DataContext as FieldPropertyTreeNode;
                if (propertyNode != null)
                {
                    RepeatingSectionUserControlViewModel viewModel = this.DataContext as RepeatingSectionUserControlViewModel;
                    if (viewModel != null)
                    {
                        //Prompt Delete Confirmation
                        string message = LocalisationUtils.GetResource("customMessageBox_DeletePropertyConfirmation_Message");
                        CustomMessageBoxResult result = CustomMessageBoxWindow.ShowCustomMessageBox(new CustomMessageBoxInput
                        {
                            WindowTitle = "Docwise",
                            Message = message,
                            Button = CustomMessageBoxButton.YesNo,
                            Icon = MessageBoxImage.Warning
                        }).Result;
                        if (result == CustomMessageBoxResult.Yes)
                        {
                            propertyNode.Parent.DeleteProperty(propertyNode);

                            viewModel.SaveFieldPropertiesCommand.Execute(propertyNode);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Forwards to the JS-paths panel's own view model; nothing happens when the control's view
        /// model is absent.
        /// </summary>
        private void ExpandAll_Click(object sender, RoutedEventArgs e)
        {
            RepeatingSectionUserControlViewModel viewModel = this.DataContext as RepeatingSectionUserControlViewModel;
            viewModel?.JSPathsUserControlDataContext.ExpandAllCommand.Execute();
        }

        private void CollapseAll_Click(object sender, RoutedEventArgs e)
        {
            RepeatingSectionUserControlViewModel viewModel = this.DataContext as RepeatingSectionUserControlViewModel;
            viewModel?.JSPathsUserControlDataContext.CollapseAllCommand.Execute();
        }

        /// <summary>
        /// A double-click in the JS-paths panel inserts a matter-table section built from that
        /// panel's current state; the event arguments are not read.
        /// </summary>
        private void JSPathsUserControl_FieldDoubleClick(object sender, RoutedEventArgs e)
        {
            RepeatingSectionUserControlViewModel viewModel = this.DataContext as RepeatingSectionUserControlViewModel;
            viewModel?.InsertMatterTableRepeatingSection();
        }

        /// <summary>
        /// Any selection change in the source-type combo box, including one made by binding, runs
        /// SourceTypeChangedCommand.
        /// </summary>
        private void cmbSourceType_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            RepeatingSectionUserControlViewModel viewModel = this.DataContext as RepeatingSectionUserControlViewModel;
            viewModel?.SourceTypeChangedCommand.Execute();
        }

        /// <summary>
        /// Builds a JS-path preview, skipped while the panel has no selected field.
        /// </summary>
        private void JSPathsUserControl_SelectedFieldChange(object sender, RoutedEventArgs e)
        {
            RepeatingSectionUserControlViewModel viewModel = this.DataContext as RepeatingSectionUserControlViewModel;
            if (viewModel != null && viewModel.JSPathsUserControlDataContext.SelectedField != null)
            {
                viewModel.JSPathGeneratePreview(viewModel.JSPathsUserControlDataContext.SelectedField);
            }
        }

        //generate the the preview
        private void calculatedFieldsTree_SelectedItemChanged(object sender, RoutedPropertyChangedEventArgs<object> e)
        {
            // Only field nodes trigger a preview; selecting a property node (or clearing the
            // selection) yields a null cast and does nothing.
            FieldInfoTreeNode propertyNode = e.NewValue as FieldInfoTreeNode;
            if (propertyNode != null)
            {
                RepeatingSectionUserControlViewModel viewModel = this.DataContext as RepeatingSectionUserControlViewModel;
                if (viewModel != null)
                {
                    viewModel.GeneratePreview(propertyNode);
                }
            }
        }

        /// <summary>
        /// Selection events not carrying FieldsInfoRoutedEventArgs, or carrying no
        /// SelectedFieldInfo, are ignored.
        /// </summary>
        private void calculatedFieldsTree_OnSelectionChanged(object sender, RoutedEventArgs e)
        {
            if (e is FieldsInfoRoutedEventArgs selectedFieldRoutedEventArgs && selectedFieldRoutedEventArgs.SelectedFieldInfo != null)
            {
                var viewModel = DataContext as RepeatingSectionUserControlViewModel;
                viewModel?.GeneratePreview(selectedFieldRoutedEventArgs.SelectedFieldInfo);
            }
        }

        private void calculatedFieldsTree_OnFieldDoubleClick(object sender, MouseButtonEventArgs e)
        {
            // e.Source is cast directly, so this handler needs the event to come from a
            // TreeListViewItemV2; only property nodes lead to an insert.
            FieldPropertyTreeNode propertyNode = ((TreeListViewItemV2)e.Source).DataContext as FieldPropertyTreeNode;
            if (propertyNode != null)
            {
                RepeatingSectionUserControlViewModel viewModel = this.DataContext as RepeatingSectionUserControlViewModel;
                if (viewModel != null)
                {
                    viewModel.InsertCalculatedFieldRepeatingSection(propertyNode.Parent.SourceFieldInfoInstance, propertyNode.Name);
                }
            }
        }

        // Required to fix context menu pop-up issues caused by window resize - Starts
        private void TreeViewItem_ContextMenuOpening(object sender, ContextMenuEventArgs e)
        {
            // Positions the tree item's context menu each time it opens: 6 below the anchor, with
            // the horizontal offset worked out from the cursor X, the menu width, the tree width
            // and the constant 19.
            var menuItem = sender as System.Windows.Controls.TreeViewItem;
            var menu = menuItem?.ContextMenu;
            if (menu != null)
            {
                menu.VerticalOffset = 6d;
                menu.HorizontalOffset = ContextMenuHelper.ComputeHorizontalOffset(e.CursorLeft, menu.ActualWidth, calculatedFieldsTree.ActualWidth, 19d);
            }
        }
        // Required to fix context menu pop-up issues caused by window resize - Ends

        private void questionsTree_OnFieldDoubleClick(object sender, RoutedEventArgs e)
        {
            // Question-tree double-clicks insert with MappingType.MatterField and "[]". The
            // calculation and template trees pass the same "[]" but MappingType.CalculatedColumn.
            if (e is FieldsInfoRoutedEventArgs propertyNodeRoutedEventArgs)
            {
                var viewModel = DataContext as RepeatingSectionUserControlViewModel;
                viewModel?.InsertRepeatingSection(propertyNodeRoutedEventArgs.SelectedFieldProperty.Parent.SourceFieldInfoInstance, propertyNodeRoutedEventArgs.SelectedFieldProperty.Name, MappingType.MatterField, "[]");
            }
        }

        // For Question Tree
        private void questionsTree_OnSelectionChanged(object sender, RoutedEventArgs e)
        {
            // Previews the selected question field, ignoring events without field info.
            if (e is FieldsInfoRoutedEventArgs selectedFieldRoutedEventArgs && selectedFieldRoutedEventArgs.SelectedFieldInfo != null)
            {
                var viewModel = DataContext as RepeatingSectionUserControlViewModel;
                viewModel?.GeneratePreview(selectedFieldRoutedEventArgs.SelectedFieldInfo);
            }
        }

        /// <summary>
        /// Finds the property's parent field in the document. SelectedFieldProperty is dereferenced
        /// without a check, so the event must carry one.
        /// </summary>
        private void questionsTree_OnFindInDocumentClick(object sender, RoutedEventArgs e)
        {
            if (e is FieldsInfoRoutedEventArgs fieldsInfoRoutedEventArgs)
            {
                var viewModel = DataContext as RepeatingSectionUserControlViewModel;
                viewModel?.FindInDocumentCommand.Execute(fieldsInfoRoutedEventArgs.SelectedFieldProperty.Parent.SourceFieldInfoInstance);
            }
        }

        // For Calculation Tree  
        private void calculationsTree_OnFieldPropertyChanged(object sender, RoutedEventArgs e)
        {
            // Any property change raised by the calculations tree is saved straight away with the
            // changed property.
            if (e is FieldsInfoRoutedEventArgs fieldsInfoRoutedEventArgs)
            {
                var viewModel = DataContext as RepeatingSectionUserControlViewModel;
                viewModel?.SaveFieldPropertiesCommand.Execute(fieldsInfoRoutedEventArgs.SelectedFieldProperty);
            }
        }

        /// <summary>
        /// Inserts from the calculations tree using the property's parent field and name, mapped as
        /// a calculated column.
        /// </summary>
        private void calculationsTree_OnFieldDoubleClick(object sender, RoutedEventArgs e)
        {
            if (e is FieldsInfoRoutedEventArgs fieldsInfoRoutedEventArgs)
            {
                var viewModel = DataContext as RepeatingSectionUserControlViewModel;
                viewModel?.InsertRepeatingSection(fieldsInfoRoutedEventArgs.SelectedFieldProperty.Parent.SourceFieldInfoInstance, fieldsInfoRoutedEventArgs.SelectedFieldProperty.Name, MappingType.CalculatedColumn, "[]");
            }
        }

        /// <summary>
        /// Passes the selected field to AddFunctionResultsPropertiesToSchema; unlike the selection
        /// handlers, a null SelectedFieldInfo is passed on unchecked.
        /// </summary>
        private void calculationsTree_AutoPopulateFieldProperty(object sender, RoutedEventArgs e)
        {
            if (e is FieldsInfoRoutedEventArgs fieldsInfoRoutedEventArgs)
            {
                var viewModel = DataContext as RepeatingSectionUserControlViewModel;
                viewModel?.AddFunctionResultsPropertiesToSchema(fieldsInfoRoutedEventArgs.SelectedFieldInfo);
            }
        }

        /// <summary>
        /// Previews the selected calculation field, ignoring events without field info.
        /// </summary>
        private void calculationsTree_OnSelectionChanged(object sender, RoutedEventArgs e)
        {
            if (e is FieldsInfoRoutedEventArgs selectedFieldRoutedEventArgs && selectedFieldRoutedEventArgs.SelectedFieldInfo != null)
            {
                var viewModel = DataContext as RepeatingSectionUserControlViewModel;
                viewModel?.GeneratePreview(selectedFieldRoutedEventArgs.SelectedFieldInfo);
            }
        }

        /// <summary>
        /// Same lookup as the question tree: finds the property's parent field in the document.
        /// </summary>
        private void calculationsTree_OnFindInDocumentClick(object sender, RoutedEventArgs e)
        {
            if (e is FieldsInfoRoutedEventArgs fieldsInfoRoutedEventArgs)
            {
                var viewModel = DataContext as RepeatingSectionUserControlViewModel;
                viewModel?.FindInDocumentCommand.Execute(fieldsInfoRoutedEventArgs.SelectedFieldProperty.Parent.SourceFieldInfoInstance);
            }
        }

        // For WordApp Templates Tree
        private void wordappTemplatesTree_OnFieldDoubleClick(object sender, RoutedEventArgs e)
        {
            // Template-tree double-clicks are mapped as calculated columns, matching the
            // calculations tree.
            if (e is FieldsInfoRoutedEventArgs propertyNodeRoutedEventArgs)
            {
                var viewModel = DataContext as RepeatingSectionUserControlViewModel;
                viewModel?.InsertRepeatingSection(propertyNodeRoutedEventArgs.SelectedFieldProperty.Parent.SourceFieldInfoInstance, propertyNodeRoutedEventArgs.SelectedFieldProperty.Name, MappingType.CalculatedColumn, "[]");
            }
        }

        /// <summary>
        /// Previews the selected template field, ignoring events without field info.
        /// </summary>
        private void wordappTemplatesTree_OnSelectionChanged(object sender, RoutedEventArgs e)
        {
            if (e is FieldsInfoRoutedEventArgs selectedFieldRoutedEventArgs && selectedFieldRoutedEventArgs.SelectedFieldInfo != null)
            {
                var viewModel = DataContext as RepeatingSectionUserControlViewModel;
                viewModel?.GeneratePreview(selectedFieldRoutedEventArgs.SelectedFieldInfo);
            }
        }

        /// <summary>
        /// Finds the selected template property's parent field in the document.
        /// </summary>
        private void wordappTemplatesTree_OnFindInDocumentClick(object sender, RoutedEventArgs e)
        {
            if (e is FieldsInfoRoutedEventArgs fieldsInfoRoutedEventArgs)
            {
                var viewModel = DataContext as RepeatingSectionUserControlViewModel;
                viewModel?.FindInDocumentCommand.Execute(fieldsInfoRoutedEventArgs.SelectedFieldProperty.Parent.SourceFieldInfoInstance);
            }
        }

        /// <summary>
        /// Find-in-document for the JS-paths panel runs a separate command that takes no argument.
        /// </summary>
        private void JSPathsUserControl_FindInDocument_Click(object sender, RoutedEventArgs e)
        {
            var viewModel = DataContext as RepeatingSectionUserControlViewModel;
            viewModel?.JsPathsFindInDocumentCommand.Execute();
        }

        /// <summary>
        /// Runs only when the menu item's data is a property node and the view model is present;
        /// the search targets the property's parent field.
        /// </summary>
        private void FindInDocument_Click(object sender, RoutedEventArgs e)
        {
            if (sender is MenuItem menuItem && menuItem.DataContext is FieldPropertyTreeNode node
                && DataContext is RepeatingSectionUserControlViewModel viewModel)
            {
                viewModel.FindInDocumentCommand.Execute(node.Parent.SourceFieldInfoInstance);
            }
        }

        /// <summary>
        /// Order matters: Mode switches the row to the editor, the flag is cleared so a stale
        /// Escape cannot cancel this edit, and BeginEdit opens the edit that LostFocus later ends
        /// with EndEdit or CancelEdit.
        /// </summary>
        private void StartEditingProperty(FieldPropertyTreeNode fieldPropertyNode)
        {
            fieldPropertyNode.Mode = "edit";
            cancelEdit = false;
            fieldPropertyNode.BeginEdit();
        }

        /// <summary>
        /// Sets ShowFindInDocument from whatever element was right-clicked. When that element's
        /// data is not a FieldModel the property is left unchanged, so it keeps the value from the
        /// previous opening.
        /// </summary>
        private void JSPathsUserControl_ContextMenuOpening(object sender, ContextMenuEventArgs e)
        {
            var viewmodel = DataContext as RepeatingSectionUserControlViewModel;
            if (viewmodel != null && e.OriginalSource is FrameworkElement originalSource && originalSource.DataContext is FieldModel fieldModel)
            {
                viewmodel.ShowFindInDocument = fieldModel.ItemType == ITEMTYPE_FIELD;
            }
        }
    }
}
