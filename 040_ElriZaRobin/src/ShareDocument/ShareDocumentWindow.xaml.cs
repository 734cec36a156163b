/*
 * Hosts a web share page in a WebView2 control and turns the page's messages into window actions.
 * The constructor loads the module, reads the application name, keeps the input and starts
 * WebView2 setup. Setup builds the page URL from the input, navigates to it and subscribes to web
 * messages. Each message is JSON with a message key and a data payload. The key routes the message
 * to closing the window, opening an external link or showing a message box.
 */
using ElriZa.Robin.Common.CustomMessageBox;
using ElriZa.Robin.PrismCommon;
using ElriZa.Services.DI;
using Microsoft.Web.WebView2.Core;
using Newtonsoft.Json.Linq;
using Prism.Modularity;
using System;
using System.Diagnostics;
using System.IO;
using System.Windows;

namespace ElriZa.Robin.ShareDocument
{
    public partial class ShareDocumentWindow : PrismBootstrappedWindow
    {
        private ShareDocumentInput _shareDocInput;
        /// <summary>
        /// Used as the title of message boxes shown for page alerts and errors.
        /// </summary>
        private string _applicationName;
        public ShareDocumentWindow(ShareDocumentInput shareDocInput) : base(typeof(ShareDocumentModule), shareDocInput)
        {
            IModuleManagerExtensions.LoadModule<ShareDocumentModule>(moduleManager);
            IAppMetaOptions appOptions = ServiceLocator.Resolve<IAppMetaOptions>();
            this._applicationName = appOptions.ApplicationName;
            _shareDocInput = shareDocInput;
            InitializeComponent();
            // Set after InitializeComponent, so this replaces any DataContext the XAML assigned.
            this.DataContext = new ShareDocumentWindowViewModel();
            // InitWebView2Async is async void, so the constructor returns before WebView2 is
            // ready.
            this.Dispatcher.Invoke(() =>
            {
                InitWebView2Async();   
            });
        }
        private async void InitWebView2Async()
        {
            // WebView2 keeps its user data in a dedicated folder under the user's local
            // application data.
            string appDir = Path.Combine(System.Environment.GetFolderPath(System.Environment.SpecialFolder.LocalApplicationData), "Harbor Suite", "ObvoLioShareScreen");
            CoreWebView2Environment environment = await CoreWebView2Environment.CreateAsync(null, appDir, null);
            await webView.EnsureCoreWebView2Async(environment);
            // Navigation and the message subscription happen only when a share URL was supplied;
            // without one the control is initialised but shows nothing.
            if (webView != null && webView.CoreWebView2 != null && !string.IsNullOrEmpty(_shareDocInput.ObvoLioShareScreenUrl))
            {
                string finalUrl = getShareScreenUrl();
                webView.CoreWebView2.Navigate(finalUrl);
                webView.CoreWebView2.WebMessageReceived += RespondToUserAction;
            }
        }
        /// <summary>
        /// The page posts a JSON string shaped like
        /// {"message":"system.alert","data":{"message":"text"}}. The message key picks the action,
        /// and the data value is passed on as JSON text. Keys not listed below are ignored.
        /// </summary>
        public void RespondToUserAction(object sender, CoreWebView2WebMessageReceivedEventArgs args)
        {
            string jsonStr = args.TryGetWebMessageAsString();
            string messageKey = getJsonPropertyValue(jsonStr, "message");
            string jsonData = getJsonPropertyValue(jsonStr, "data");
            switch (messageKey)
            {
                case "system.close":
                    this.CloseWindow();
                    break;
                case "system.openUrl":
                    this.OpenWhatIsObvoLioUrl(jsonData);
                    break;
                case "system.alert":
                    this.ShowMessageBox(jsonData, MessageBoxImage.Information);
                    break;
                case "system.error":
                    this.ShowMessageBox(jsonData, MessageBoxImage.Error);
                    break;
                case "system.setWindowTitle":
                    // do nothing for now.                
                    break;
            }
        }
        private void CloseWindow()
        {
            this.Close();
        }
        /// <summary>
        /// Opens a link only when openExternal is true and url is an absolute http or https URI. An
        /// https address is handed to Process.Start, while a file: URI or a relative path is not.
        /// </summary>
        private void OpenWhatIsObvoLioUrl(string jsonData)
        {
            string message = getJsonPropertyValue(jsonData, "url");
            // A JSON boolean comes back from ToString as "True" or "False", which bool.Parse
            // accepts.
            bool isOpenExternal = bool.Parse(getJsonPropertyValue(jsonData, "openExternal"));
            if (!string.IsNullOrEmpty(message) && isOpenExternal
                && Uri.TryCreate(message, UriKind.Absolute, out Uri uri)
                && (uri.Scheme == Uri.UriSchemeHttp || uri.Scheme == Uri.UriSchemeHttps))
            {
                Process.Start(uri.AbsoluteUri);
            }
        }
        /// <summary>
        /// Shows the data's message text in an OK-only custom box, titled with the application name
        /// and using the icon the caller chose.
        /// </summary>
        private void ShowMessageBox(string jsonData, MessageBoxImage icon)
        {
            string message = getJsonPropertyValue(jsonData, "message");
            var customMessageInput = new CustomMessageBoxInput
            {
                WindowTitle = this._applicationName,
                Message = message,
                Button = CustomMessageBoxButton.OK,
                Icon = icon
            };
            CustomMessageBoxWindow.ShowCustomMessageBox(customMessageInput);
        }
        /// <summary>
        /// Parses the text as a JSON object and returns the named property as text. A string value
        /// comes back unquoted and an object comes back as JSON text, which lets callers parse the
        /// data payload again.
        /// </summary>
        private string getJsonPropertyValue(string jsonStr, string propName)
        {
            JObject jsonObj = JObject.Parse(jsonStr);
            return jsonObj.GetValue(propName).ToString();
        }
        /// <summary>
        /// A base URL without a trailing slash gains one. The embedded share path and a query
        /// carrying isOffice, the auth token, document id, matter id, environment and region are
        /// then appended in that order.
        /// </summary>
        private string getShareScreenUrl()
        {
            string url = _shareDocInput.ObvoLioShareScreenUrl;
            if (!url.EndsWith("/"))
            {
                url = url + "/";
            }
            return url + "embedded/share?isOffice=true&authtoken=" + _shareDocInput.AuthToken + "&documentId=" + _shareDocInput.DocumentId + "&matterId=" + _shareDocInput.MatterId + "&env=" + _shareDocInput.Environment + "&region=" + _shareDocInput.Region;
        }
    }
}
