/*
 * Hosts a WebView2 code editor page in a WPF window and passes data between that page and
 * CodeEditorViewModel. The constructor loads the module, resolves the editor service, makes the
 * process main window the owner, wires view-model events and then starts WebView2 initialisation.
 * Initialisation injects helper scripts that post JSON messages with an action of init, save or
 * code, and ReceiveCode sends each one to editor setup or to the view model. Outgoing text such as
 * parameters, typings and clicked parameter names reaches page functions as Base64. Closing the
 * window disposes the WebView and sets a flag that stops later visibility handling.
 */
using ElriZa.Content.Models;
using ElriZa.Robin.Common.CustomMessageBox;
using ElriZa.Robin.Common.Localisation;
using ElriZa.Robin.PrismCommon;
using ElriZa.Services.Contracts;
using ElriZa.Services.DI;
using Microsoft.Web.WebView2.Core;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using Prism.Modularity;
using System;
using System.ComponentModel;
using System.Diagnostics;
using System.IO;
using System.Text;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Interop;

namespace ElriZa.Robin.CodeEditor
{
    public partial class CodeEditorView : PrismBootstrappedWindow
    {

        /// <summary>
        /// Set once the WebView has been disposed on close, and read by the visibility handler so
        /// it stops scripting the control.
        /// </summary>
        private bool _disposed;
        private string _url;
        /// <summary>
        /// Holds the initialisation call so it can be passed to Dispatcher.Invoke.
        /// </summary>
        private Delegate DoNavigation;

        private CodeEditorViewModel _viewModel;
        private readonly ICodeEditorService _codeEditorService;
        private CodeEditorContext _context;

        public CodeEditorView(CodeEditorContext context, LeapFunction leapFunction)
            : base(typeof(CodeEditorModule), context)
        {
            _context = context;
            // Loading the module runs its view-to-view-model registration, and this happens before
            // InitializeComponent runs and before SetupViewModel reads DataContext.
            moduleManager.LoadModule<CodeEditorModule>();
            
            InitializeComponent();
            _codeEditorService = ServiceLocator.Resolve<ICodeEditorService>();

            ConfigureWindow();
            SetupViewModel(context, leapFunction);
            // Started last, so _viewModel is already assigned when any page message reaches
            // ReceiveCode.
            SetupWebView2();
        }

        private void ConfigureWindow()
        {
            var wih = new WindowInteropHelper(this);
            // The owner is the process's main window, so this editor window stays tied to and
            // above it.
            wih.Owner = Process.GetCurrentProcess().MainWindowHandle;
        }

        private void SetupViewModel(CodeEditorContext context, LeapFunction leapFunction)
        {
            // If DataContext is null, nothing below runs: no icon is set, no events are wired and
            // InitData is not called.
            _viewModel = (CodeEditorViewModel)DataContext;
            if (_viewModel != null)
            {
                this.Icon = _viewModel.BrandIconSource;

                _viewModel.OnOpenDevTools += viewModel_OnOpenDevTools;
                _viewModel.OnEditorParametersChanged += viewModel_OnEditorParametersChanged;
                // The view model closes the window through this callback instead of holding a
                // reference to the window.
                _viewModel.CloseAction = () => Close();

                _viewModel.InitData(context, leapFunction);
            }
        }

        private void SetupWebView2()
        {
            // The editor page is expected beside the executable under Resources/CodeEditor.
            _url = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Resources", "CodeEditor", "index.html");

            DoNavigation = new Action(() => { InitWebView2Async(); });
            // Send priority with Invoke runs the call at once on the UI thread, and the async
            // method returns to here at its first await.
            Dispatcher.Invoke(System.Windows.Threading.DispatcherPriority.Send, DoNavigation);
        }

        private async void InitWebView2Async()
        {
            // LOCAL APP DATA
            string userFolder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "NordeDor", "CodeEditor");
            
            // Browser profile data goes to one fixed folder under local app data, whatever the
            // window or document.
            CoreWebView2Environment coreWebView2Environment = await CoreWebView2Environment.CreateAsync(null, userFolder);
            await webView.EnsureCoreWebView2Async(coreWebView2Environment);
            
            webView.NavigationCompleted += NavigationCompleted;
            // These scripts run in each new document before the page's own scripts and define the
            // handle functions that post {action, payload} messages back. They are registered
            // before Source is set, so they are present for the first load.
            await webView.CoreWebView2.AddScriptToExecuteOnDocumentCreatedAsync("window.handleInit = function() { window.chrome.webview.postMessage({ action: 'init' }); };");
            await webView.CoreWebView2.AddScriptToExecuteOnDocumentCreatedAsync("window.handleSave = function(code) { window.chrome.webview.postMessage({ action: 'save', payload: code }); };");
            await webView.CoreWebView2.AddScriptToExecuteOnDocumentCreatedAsync("window.handleCode = function(code) { window.chrome.webview.postMessage({ action: 'code', payload: code }); };");
            webView.Source = new Uri(_url);
            // Each posted message is handled by ReceiveCode.
            webView.CoreWebView2.WebMessageReceived += ReceiveCode;
        }

        private async void viewModel_OnOpenDevTools()
        {
            if (webView?.CoreWebView2 != null)
            {
                webView.CoreWebView2.OpenDevToolsWindow();
            }
        }

        private async void viewModel_OnEditorParametersChanged(string code)
        {
            // The code is sent as Base64 so quotes and line breaks cannot end the script string
            // literal early. For example, a"b would otherwise close the literal after a.
            var base64String = Convert.ToBase64String(Encoding.UTF8.GetBytes(code));
            await webView.CoreWebView2.ExecuteScriptAsync($"setExtraContext(\"{base64String}\")");
        }

        private async void ParameterName_OnPreviewMouseDown(object sender, MouseButtonEventArgs e)
        {
            var textBlock = (TextBlock)sender;
            // Clicking a parameter name inserts its text at the editor cursor, and it is
            // Base64-encoded for the same quoting reason.
            var base64Literal = Convert.ToBase64String(Encoding.UTF8.GetBytes(textBlock.Text));
            await webView.CoreWebView2.ExecuteScriptAsync($"appendAtCursor(\"{base64Literal}\")");
        }

        private async void WebView_OnIsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            // Skipped after disposal, when the control becomes hidden, and while CoreWebView2 has
            // not been created yet.
            if (!_disposed && Convert.ToBoolean(e.NewValue) && webView.CoreWebView2 != null)
            {
                await webView.CoreWebView2.ExecuteScriptAsync("sizeToFit()");
            }
        }

        private async void WebView_OnSizeChanged(object sender, SizeChangedEventArgs e)
        {
            if (webView.CoreWebView2 != null)
            {
                await webView.CoreWebView2.ExecuteScriptAsync($"sizeToFit({webView.Height})");
            }
        }

        private async void OK_OnClick(object sender, RoutedEventArgs e)
        {
            // This only asks the page to emit its code. The save itself happens later, when a save
            // message reaches ReceiveCode and is passed to HandleSave.
            await webView.CoreWebView2.ExecuteScriptAsync($"emitSave()");
        }

        private void Cancel_OnClick(object sender, RoutedEventArgs e)
        {
            DialogResult = false;
            Close();
        }

        private async void RunCode_OnClick(object sender, RoutedEventArgs e)
        {
            // Same round trip as saving: the code runs only when a code message comes back and is
            // passed to RunCode.
            await webView.CoreWebView2.ExecuteScriptAsync($"emitCode()");
        }

        private async void InitEditorCode()
        {
            // Loading ends as soon as the page reports init, even when there is no code to load.
            _viewModel.EditorLoading = false;

            if (!string.IsNullOrEmpty(_viewModel.SelectedItem?.Code))
            {
                // JsonConvert.ToString turns the code into a quoted and escaped script literal.
                // For example, a"b becomes "a\"b".
                await webView.CoreWebView2.ExecuteScriptAsync($"setValue({JsonConvert.ToString(_viewModel.SelectedItem?.Code)})");
            }
        }

        private async void InitEditorTypings()
        {
            // The typings depend on the context's ContentDevelopmentEnabled flag. They are fetched
            // asynchronously, so they may reach the page before or after the code set by
            // InitEditorCode.
            var typings = await _codeEditorService.GetTypings(_context.ContentDevelopmentEnabled);
            var typingsBase64 = Convert.ToBase64String(Encoding.UTF8.GetBytes(typings));

            await webView.CoreWebView2.ExecuteScriptAsync($"setTypings(\"{typingsBase64}\")");
        }

        private void NavigationCompleted(object sender, CoreWebView2NavigationCompletedEventArgs args)
        {
            // Only failure is handled here: loading is cleared and an error box is shown. A
            // successful load leaves EditorLoading set until the page sends init.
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

        public void ReceiveCode(object sender, CoreWebView2WebMessageReceivedEventArgs args)
        {
            // Messages are JSON objects built by the injected handle functions. The action string
            // picks the branch, and any other action is ignored.
            var jObjData = JObject.Parse(args.WebMessageAsJson);
            var action = jObjData.GetValue("action").ToString();

            switch (action)
            {
                case "init":
                    // Sent by handleInit once the page is ready. The first two calls are async
                    // void and are not awaited, so the parameter update starts without waiting for
                    // them.
                    InitEditorCode();
                    InitEditorTypings();
                    _viewModel.UpdateParametersInEditor();

                    break;
                case "save":
                    // For a string payload, ToString gives the raw text, not a JSON-quoted string.
                    var code = jObjData.GetValue("payload").ToString();
                    _viewModel.HandleSave(code);

                    break;
                case "code":
                    var javascript = jObjData.GetValue("payload").ToString();
                    _viewModel.RunCode(javascript);

                    break;
            }
        }

        private void CodeEditorView_OnClosing(object sender, CancelEventArgs e)
        {
            // Disposal runs synchronously on the UI thread, and _disposed then keeps the
            // visibility handler from touching the disposed control.
            Delegate DoDispose = new Action(() =>
            {
                if (webView != null)
                {
                    webView.Dispose();
                    _disposed = true;
                }
            });

            Dispatcher.Invoke(System.Windows.Threading.DispatcherPriority.Send, DoDispose);
        }
    }
}
