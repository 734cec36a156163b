/*
 * Shows a consent page in a WebView2 browser owned by the process's main window. The constructor
 * loads the consent module and copies the caller's input onto the shared context through the
 * mapper before the XAML is built, so the view model, which reads the context in its constructor,
 * gets the mapped title and icon. It then builds a passthrough address from the token's jti claim
 * and the auth and re-authentication addresses, and starts WebView2 on the dispatcher. The window
 * closes itself once the browser's address ends in "close".
 */
using AutoMapper;
using ElriZa.Robin.PrismCommon;
using ElriZa.Robin.Utility;
using ElriZa.Services.Logging;
using Microsoft.Web.WebView2.Core;
using Prism.Ioc;
using Prism.Modularity;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Web;
using System.Windows;
using System.Windows.Interop;

namespace ElriZa.Robin.Consent
{
    /// <summary>
    /// Interaction logic for UserConsentWindow.xaml
    /// </summary>
    public partial class UserConsentWindow : PrismBootstrappedWindow
    {
        private readonly ILogger _logger;

        private readonly UserConsentWindowViewModel viewModel;

        private System.Delegate DoNavigation;
        private string _url;
        
        public UserConsentWindow(UserConsentInput userConsentInput) : base(typeof(UserConsentModule), userConsentInput)
        {
            _logger = LoggerFactory.Create<UserConsentWindow>();
            moduleManager.LoadModule<UserConsentModule>();

            var context = bootstrapper.Container.Resolve(typeof(IContext)) as IContext;
            var mapper = bootstrapper.Container.Resolve(typeof(IMapper)) as IMapper;
            mapper.Map<UserConsentInput, IContext>(userConsentInput, context);

            InitializeComponent();

            ConfigureWindow();

            viewModel = DataContext as UserConsentWindowViewModel;

            _url = BuildUrl(userConsentInput);

            SetupWebView2();
        }

        private string BuildUrl(UserConsentInput userConsentInput)
        {
            string jtiKey = "jti";
            string audKey = "aud";
            Dictionary<string, string> tokenFields = TokenUtils.GetTokenFields(new string[] { jtiKey, audKey }, userConsentInput.LeapToken);
            string jti = tokenFields[jtiKey];

            string closeUrl = $"{userConsentInput.AuthUri}oauth/close";
            // AuthUri is joined without a separator, so it must end with a slash, and
            // ReAuthenticationUri must already hold a query, since "&redirectUrl=" is appended
            // directly.
            string reauthUrl = userConsentInput.ReAuthenticationUri + "&redirectUrl=" + closeUrl;
            string encodedReAuthUrl = HttpUtility.UrlEncode(reauthUrl);

            // With AuthUri "A/", jti "J" and ReAuthenticationUri "R?x=1", the result is
            // "A/oauth/passthrough?jti=J&redirect=" followed by the encoded
            // "R?x=1&redirectUrl=A/oauth/close".
            string url = $"{userConsentInput.AuthUri}oauth/passthrough?jti={jti}&redirect={encodedReAuthUrl}";
            return url;
        }

        private void ConfigureWindow()
        {
            WindowInteropHelper helper = new WindowInteropHelper(this);
            helper.Owner = Process.GetCurrentProcess().MainWindowHandle;
        }

        private void SetupWebView2()
        {
            this.DoNavigation = new Action(()=> 
            {
                InitializeWebView2Async();

            });

            // Send priority runs the action synchronously on the UI thread; the async method
            // returns at its first await, so the constructor finishes before the browser is ready.
            Dispatcher.Invoke(
                System.Windows.Threading.DispatcherPriority.Send,
                DoNavigation);
        }

        private async void InitializeWebView2Async()
        {
            try
            {
                string appData = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData);
                string myAppData = Path.Combine(appData, "NordeDor", "UserConsent");
                // Keeps the browser's user data in a fixed folder under local application data, so
                // it persists between runs.
                var env = await CoreWebView2Environment.CreateAsync(null, myAppData);
                await webView.EnsureCoreWebView2Async(env);

                webView.CoreWebView2.Navigate(_url);
                webView.CoreWebView2.SourceChanged += CoreWebView2_SourceChanged;
            }
            catch (Exception exception)
            {
                // Errors from creating the environment or navigating are only logged, and the
                // window stays open.
                _logger.Error(exception);
            }
        }

        public void CoreWebView2_SourceChanged(object sender, CoreWebView2SourceChangedEventArgs e)
        {
            // Any address ending in "close" matches, including the oauth/close address placed in
            // the re-authentication redirect.
            if (webView.Source.ToString().EndsWith("close"))
            {
                Close();
            }
        }
    }
}
