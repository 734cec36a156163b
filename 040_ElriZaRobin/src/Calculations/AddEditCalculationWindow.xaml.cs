/*
 * Hosts a web-based code editor in a WebView2 control so the user can write a calculation's code,
 * and keeps the editor and the window's view model in step. The constructor wires view model
 * events, then loads a local editor page and injects functions that let the page post 'init',
 * 'save' and 'code' messages back to the host. ReceiveCode handles those messages: 'init' fills
 * the editor, 'save' hands code to the view model, 'code' runs it. View model events push
 * parameters, function typings, renames and default code into the page as base64 text, because
 * base64 contains no double quotes and can sit inside a quoted script argument. Closing disposes
 * the WebView2 and sets _disposed, which some handlers check before calling the page.
 */
using ElriZa.Content.Contracts.Models;
using ElriZa.Robin.Calculations.AddEdit;
using ElriZa.Robin.Common.ConditionalBuilder;
using ElriZa.Robin.Common.CustomMessageBox;
using ElriZa.Robin.Common.Localisation;
using ElriZa.Robin.Utility;
using ElriZa.Services.Contracts;
using ElriZa.Services.Contracts.Models;
using ElriZa.Services.DI;
using ElriZa.Services.Logging;
using Microsoft.Web.WebView2.Core;
using Newtonsoft.Json.Linq;
using System;
using System.ComponentModel;
using System.IO;
using System.Diagnostics;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Interop;
using System.Text.RegularExpressions;
using System.Text;

namespace ElriZa.Robin.Calculations
{
    public partial class AddEditCalculationWindow : System.Windows.Markup.IComponentConnector, System.Windows.Markup.IStyleConnector
    {
        private readonly ILogger _logger;
        private bool _disposed;
        /// <summary>
        /// Full path of the editor page, built in SetupWebView2.
        /// </summary>
        private string _url;
        /// <summary>
        /// Holds the action that starts WebView2 setup, run on the dispatcher in SetupWebView2.
        /// </summary>
        private Delegate DoNavigation;
        /// <summary>
        /// Null when DataContext is not an AddEditCalculationWindowViewModel, in which case no view
        /// model events are wired.
        /// </summary>
        private AddEditCalculationWindowViewModel _viewModel;
        private readonly ICodeEditorService _codeEditorService;
        private AddEditCalculationWindowInput _input;

        /// <summary>
        /// Also runs first from the input constructor, so InitializeComponent and the logger are
        /// ready before any setup step.
        /// </summary>
        public AddEditCalculationWindow()
        {
            this.InitializeComponent();
            _logger = LoggerFactory.Create<AddEditCalculationWindow>();
        }
        public AddEditCalculationWindow(AddEditCalculationWindowInput addEditCalculationWindowInput) : this()
        {
            _input = addEditCalculationWindowInput;
            _codeEditorService = ElriZa.Services.DI.ServiceLocator.Resolve<ICodeEditorService>();
            // Order matters: SetupViewModel reads DataContext, which exists only after
            // InitializeComponent, and InitData runs before the editor page loads.
            ConfigureWindow();
            SetupViewModel(addEditCalculationWindowInput);
            SetupWebView2();
        }

        private void ConfigureWindow()
        {
            // Making the process main window the owner keeps this dialog above it.
            WindowInteropHelper helper = new WindowInteropHelper(this);
            helper.Owner = Process.GetCurrentProcess().MainWindowHandle;
        }

        private void SetupViewModel(AddEditCalculationWindowInput addEditCalculationWindowInput)
        {
            _viewModel = DataContext as AddEditCalculationWindowViewModel;
            if (_viewModel != null)
            {
                Icon = _viewModel.BrandIconSource;
                _viewModel.OnOpenDevTools += viewModel_OnOpenDevTools;
                _viewModel.OnEditorParametersChanged += viewModel_OnEditorParametersChanged;
                _viewModel.OnEditorParametersRenamed += viewModel_OnEditorParametersRenamed;
                _viewModel.OnEditorFunctionsChanged += viewModel_OnEditorFunctionsChanged;
                _viewModel.OnReturnTypeChanged += viewModel_OnReturnTypeChanged;
                _viewModel.OnSwitchToAdvancedMode += _viewModel_OnSwitchToAdvancedMode;
                // Lets the view model close the window and pass its DialogResult through
                // CloseWithResult.
                _viewModel.CloseAction = () =>
                {
                    CloseWithResult();
                };
                _viewModel.InitData(addEditCalculationWindowInput);
            }
        }

        private void SetupWebView2()
        {
            _url = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Resources", "CodeEditor", "index.html");
            DoNavigation = new Action(() =>
            {
                InitWebView2Async();
            });
            // Send priority runs the action synchronously on the UI thread. Because
            // InitWebView2Async is async void, this call returns at its first await.
            Dispatcher.Invoke(System.Windows.Threading.DispatcherPriority.Send, DoNavigation);
        }

        private async void InitWebView2Async()
        {
            // Editor browser data lives in a per-user folder under local application data.
            var userDataFolder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Contoso Desktop", "CodeEditor");
            var webView2Environment = await CoreWebView2Environment.CreateAsync(null, userDataFolder);
            await webView.EnsureCoreWebView2Async(webView2Environment);
            webView.NavigationCompleted += NavigationCompleted;
            // Scripts added for document creation run before the page's own scripts, so they must
            // be registered before Source is set. Each function posts a JSON message whose action
            // ReceiveCode switches on.
            await webView.CoreWebView2.AddScriptToExecuteOnDocumentCreatedAsync(@"window.handleInit = function() { window.chrome.webview.postMessage({ action: 'init' }); };");
            await webView.CoreWebView2.AddScriptToExecuteOnDocumentCreatedAsync(@"window.handleSave = function(code) { window.chrome.webview.postMessage({ action: 'save', payload: code }); };");
            await webView.CoreWebView2.AddScriptToExecuteOnDocumentCreatedAsync(@"window.handleCode = function(code) { window.chrome.webview.postMessage({ action: 'code', payload: code }); };");
            webView.Source = new Uri(_url);
            webView.CoreWebView2.WebMessageReceived += ReceiveCode;
            await webView.CoreWebView2.ExecuteScriptAsync("sizeToFit()");
        }

        private void viewModel_OnOpenDevTools()
        {
            if (webView?.CoreWebView2 != null) webView.CoreWebView2.OpenDevToolsWindow();
        }

        /// <summary>
        /// Swaps in the new return type's default code only when the editor is empty or still holds
        /// the old type's default. The comparison is on base64, the form CreateDefaultCode returns
        /// here, so any user edit keeps the code unchanged.
        /// </summary>
        private async void viewModel_OnReturnTypeChanged(DataType oldValue, DataType newValue)
        {
            if (webView?.CoreWebView2 != null && _viewModel.IsAdvancedMode)
            {
                string unescapedCode = await GetTrimmedUnescapedCode();
                if (string.IsNullOrEmpty(unescapedCode) || Convert.ToBase64String(Encoding.UTF8.GetBytes(unescapedCode)) == DefaultCodeUtil.CreateDefaultCode(oldValue))
                {
                    await webView.CoreWebView2.ExecuteScriptAsync(@"setValue(""" + DefaultCodeUtil.CreateDefaultCode(newValue) + @""")");
                }
            }
        }

        private async void viewModel_OnEditorParametersChanged(string code)
        {
            var encodedCode = Convert.ToBase64String(Encoding.UTF8.GetBytes(code));
            if (_disposed == false && webView?.CoreWebView2 != null)
            {
                // Skipped once the window has closed and the WebView2 is disposed.
                await webView.CoreWebView2.ExecuteScriptAsync(@"setExtraContext(""" + encodedCode + @""")");
            }
        }

        private async void viewModel_OnEditorParametersRenamed(string oldName, string newName)
        {
            if (webView?.CoreWebView2 != null && _viewModel.IsAdvancedMode)
            {
                // Replaces oldName only where a non-word character comes before and after it. For
                // example, renaming rate to price turns "x = rate * 2;" into "x = price * 2;" but
                // leaves "rateA" unchanged.
                var unescapedCodeWithRenames = Regex.Replace(await GetTrimmedUnescapedCode(), "(?<=[^\\w\\d])(" + oldName + ")(?=[^\\w\\d])", newName);
                await webView.CoreWebView2.ExecuteScriptAsync(@"setValue(""" + Convert.ToBase64String(Encoding.UTF8.GetBytes(unescapedCodeWithRenames)) + @""")");
            }
        }

        private async void viewModel_OnEditorFunctionsChanged(string code)
        {
            var encodedCode = Convert.ToBase64String(Encoding.UTF8.GetBytes(code));
            if (webView?.CoreWebView2 != null)
            {
                await webView.CoreWebView2.ExecuteScriptAsync(@"setDocumentCalculationsTypings(""" + encodedCode + @""")");
            }
        }

        private async void _viewModel_OnSwitchToAdvancedMode(string code)
        {
            // The code passed in is sent as it stands, with no base64 encoding here.
            if (!string.IsNullOrEmpty(code)) await webView.CoreWebView2.ExecuteScriptAsync(@"setValue(""" + code + @""")");
        }

        /// <summary>
        /// A left double-click on a parameter name inserts that name at the editor cursor.
        /// </summary>
        private async void ParameterName_OnMouseDown(object sender, MouseButtonEventArgs e)
        {
            if (e.LeftButton == MouseButtonState.Pressed)
            {
                if (e.ClickCount == 2)
                {
                    var senderTextBlock = (TextBlock)sender;
                    var encodedCode = Convert.ToBase64String(Encoding.UTF8.GetBytes(senderTextBlock.Text));
                    await InsertCode(encodedCode);
                }
            }
        }

        private async void WebView_OnIsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            // Refits the editor each time the control becomes visible, but not after disposal.
            if (!_disposed && Convert.ToBoolean(e.NewValue) == true)
            {
                if (webView?.CoreWebView2 != null)
                {
                    await webView.CoreWebView2.ExecuteScriptAsync("sizeToFit()");
                }
            }
        }

        private async void WebView_OnSizeChanged(object sender, SizeChangedEventArgs e)
        {
            if (webView?.CoreWebView2 != null)
            {
                await webView.CoreWebView2.ExecuteScriptAsync($"sizeToFit({webView.Height},{webView.Width})");
            }
        }

        /// <summary>
        /// OK only asks the page to emit its code. The save itself happens when a 'save' message
        /// reaches ReceiveCode.
        /// </summary>
        private async void OK_OnClick(object sender, RoutedEventArgs e)
        {
            if (webView?.CoreWebView2 != null)
            {
                await webView.CoreWebView2.ExecuteScriptAsync(@"emitSave()");
            }
        }

        private async void Cancel_OnClick(object sender, RoutedEventArgs e)
        {
            AddEditCalculationWindowViewModel dataContext = DataContext as AddEditCalculationWindowViewModel;
            if (dataContext != null)
            {
                // In advanced mode, the current editor code is passed base64-encoded so
                // IsCancelling can compare it. In basic mode an empty string is passed.
                var unescapedCode = dataContext.IsAdvancedMode ? Convert.ToBase64String(Encoding.UTF8.GetBytes(await GetTrimmedUnescapedCode())) : string.Empty;
                if (dataContext.IsCancelling(unescapedCode)) CloseWithResult();
            }
        }

        private void CloseWithResult()
        {
            var viewModel = DataContext as AddEditCalculationWindowViewModel;
            // DialogResult is copied from the view model before closing, so the caller sees the
            // view model's outcome.
            if (viewModel != null) DialogResult = viewModel.DialogResult;
            Close();
        }

        /// <summary>
        /// Like OK, this only triggers the page. The code is run when the 'code' message arrives in
        /// ReceiveCode.
        /// </summary>
        private async void RunCode_OnClick(object sender, RoutedEventArgs e)
        {
            if (webView?.CoreWebView2 != null)
            {
                await webView.CoreWebView2.ExecuteScriptAsync(@"emitCode()");
            }
        }

        private async void InitEditorCode()
        {
            // Clears the loading state before sending code, so it is cleared even when the
            // selected item has no code.
            _viewModel.EditorLoading = false;
            if (!string.IsNullOrEmpty(_viewModel.SelectedItem?.Code))
            {
                await webView.CoreWebView2.ExecuteScriptAsync(@"setValue(""" + _viewModel.SelectedItem?.Code + @""")");
            }
        }
        private async void InitEditorTypings()
        {
            // The typings depend on whether content development is enabled in the window input.
            var typings = await _codeEditorService.GetTypings(_input.ContentDevelopmentEnabled);
            var encodedCode = Convert.ToBase64String(Encoding.UTF8.GetBytes(typings));
            if (webView?.CoreWebView2 != null)
            {
                await webView.CoreWebView2.ExecuteScriptAsync(@"setTypings(""" + encodedCode + @""")");
            }
        }

        private void NavigationCompleted(object sender, CoreWebView2NavigationCompletedEventArgs args)
        {
            // A failed navigation stops the loading state and shows an error box. A successful one
            // needs no action here.
            if (!args.IsSuccess)
            {
                _viewModel.EditorLoading = false;
                CustomMessageBoxWindow.ShowCustomMessageBox(new CustomMessageBoxInput
                {
                    WindowTitle = LocalisationUtils.GetResource("customMessageBox_EditJS_Title"),
                    Message = LocalisationUtils.GetResource("customMessageBox_CalculationCodeEditorNotLoading_Message"),
                    Button = CustomMessageBoxButton.OK,
                    Icon = MessageBoxImage.Error
                });
            }
        }

        private async Task InsertCode(string encodedCode)
        {
            if (webView?.CoreWebView2 != null)
            {
                await webView.CoreWebView2.ExecuteScriptAsync(@"appendAtCursor(""" + encodedCode + @""")");
                // Moves keyboard focus back to the editor so the user can keep typing after an
                // insert.
                webView.Focus();
            }
        }

        /// <summary>
        /// Every message is JSON with an "action" string and, for save and code, a "payload"
        /// holding the editor text. Unknown actions are ignored.
        /// </summary>
        public void ReceiveCode(object sender, CoreWebView2WebMessageReceivedEventArgs args)
        {
            JObject jObject = JObject.Parse(args.WebMessageAsJson);
            string action = jObject.GetValue("action").ToString();
            switch (action)
            {
                case "init":
                    {
                        // 'init' fills the page in this order: the stored code, the typings, then
                        // parameter and document calculation context from the view model.
                        InitEditorCode();
                        InitEditorTypings();
                        _viewModel.UpdateParametersInEditor();
                        _viewModel.UpdateDocumentCalculationsInEditor();
                        break;
                    }
                case "save":
                    {
                        // Saves directly when there are no if-then statements or their expressions
                        // are empty. Otherwise the user must answer Yes first. A null list gives
                        // false for the Count test, so IsExpressionsEmpty decides.
                        if (_viewModel.SelectedItem.IfThenStatements?.Count == 0 || ConditionBuilderHelper.IsExpressionsEmpty(_viewModel.SelectedItem.IfThenStatements, _viewModel.ParameterList))
                        {
                            string escapedCode = jObject.GetValue("payload").ToString();
                            _viewModel.HandleAdvancedModeSave(escapedCode);
                        }
                        else
                        {
                            CustomMessageBoxInput input = new CustomMessageBoxInput
                            {
                                WindowTitle = LocalisationUtils.GetResource("customMessageBox_CancelCommand_Label"),
                                Message = LocalisationUtils.GetResource("customMessageBox_SavingInAdvanceModeQuestion_Message"),
                                Button = CustomMessageBoxButton.YesNo,
                                Icon = MessageBoxImage.Question
                            };
                            if (CustomMessageBoxWindow.ShowCustomMessageBox(input).Result == CustomMessageBoxResult.Yes)
                            {
                                string escapedCode = jObject.GetValue("payload").ToString();
                                _viewModel.HandleAdvancedModeSave(escapedCode);
                            }
                        }
                        break;
                    }
                case "code":
                    {
                        string escapedCode = jObject.GetValue("payload").ToString();
                        _viewModel.RunCode(escapedCode);
                        break;
                    }
            }
        }

        /// <summary>
        /// Disposes only the WebView2. The closed handler does the same and also sets _disposed.
        /// </summary>
        public void Dispose()
        {
            webView.Dispose();
        }

        private void AddEditCalculationWindow_OnClosing(object sender, CancelEventArgs e)
        {
            // Respects a cancel already set by another handler. Otherwise, unless a cancel command
            // already ran, closing is cancelled when the view model's IsCancelling returns false.
            if (e.Cancel == false)
            {
                AddEditCalculationWindowViewModel dataContext = DataContext as AddEditCalculationWindowViewModel;
                if (dataContext != null)
                {
                    if (!dataContext.HasExecutedCancel) e.Cancel = !dataContext.IsCancelling();
                }
            }
        }

        private async void Snippet_MouseDoubleClick(object sender, MouseButtonEventArgs e)
        {
            if (webView?.CoreWebView2 != null)
            {
                var dataContext = ((ListBoxItem)sender).DataContext as JavaScriptSnippet;
                try
                {
                    // this is to validate if the code is a valid base64
                    Convert.FromBase64String(dataContext.Code);
                    await InsertCode(dataContext.Code);
                }
                catch (Exception ex)
                {
                    _logger.Error(ex);
                    CustomMessageBoxWindow.ShowCustomMessageBox(new CustomMessageBoxInput
                    {
                        WindowTitle = LocalisationUtils.GetResource("customMessageBox_InsertSnippet_Title"),
                        Message = LocalisationUtils.GetResource("customMessageBox_InvalidJSSnippet_Message"),
                        Button = CustomMessageBoxButton.OK,
                        Icon = MessageBoxImage.Exclamation
                    });
                }
            }
            (DataContext as AddEditCalculationWindowViewModel).SnippetMenuIsOpen = false;
        }

        private async Task<bool> SwitchToAdvancedMode()
        {
            if (await _viewModel.SwitchToAdvancedMode())
            {
                // Reloads the editor only when the view model agrees to switch; otherwise returns
                // false and leaves the editor alone.
                InitEditorCode(); // initializing the editor with the code as it is at the time of switch to advanced mode
                return true;
            }
            return false;
        }

        private async Task<bool> SwitchToBasicMode()
        {
            var unescapedCode = await GetTrimmedUnescapedCode();
            // Unlike Cancel_OnClick, this passes plain text, not base64.
            return _viewModel.SwitchToBasicMode(unescapedCode);
        }

        private async Task<string> GetTrimmedUnescapedCode()
        {
            // ExecuteScriptAsync returns the result as JSON, so a string arrives quoted and
            // escaped. Unescaping and trimming quotes and backslashes from both ends turns "\"let
            // x = 1;\"" into let x = 1;.
            var escapedCode = await webView.CoreWebView2.ExecuteScriptAsync(@"getCode()");
            return Regex.Unescape(escapedCode).Trim(new char[] { '"', '\\' });
        }

        private void AddEditCalculationWindow_OnClosed(object sender, EventArgs e)
        {
            AddEditCalculationWindowViewModel dataContext = DataContext as AddEditCalculationWindowViewModel;
            if (dataContext != null)
            {
                // Resets the flag so the next closing of a window using this view model asks
                // again.
                dataContext.HasExecutedCancel = false;
                var doClosing = new Action(() =>
                {
                    if (webView != null)
                    {
                        webView.Dispose();
                        _disposed = true;
                    }
                });
                // Runs synchronously on the UI thread. After this, handlers that check _disposed
                // stop calling into the page.
                Dispatcher.Invoke(System.Windows.Threading.DispatcherPriority.Send, doClosing);
            }
        }

        private async void SwitchToBasicMode_Click(object sender, RoutedEventArgs e)
        {
            await SwitchToBasicMode();
        }
    }
}
