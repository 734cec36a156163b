/*
 * Static holder for the view and the shared services, filled once by Bootstrap at startup. Every
 * getter returns null until Bootstrap has run. CanStartService backs the tray menu's automatic
 * restart setting.
 */
using RenteFen.Client.FrontView.Message;
using RenteFen.Client.FrontView.Views;

namespace RenteFen.Client.FrontView.Util
{
    internal static class AppContext
    {
        private static INotificationIconView _view;
        private static INotificationDispatcher _dispatcher;
        private static CommunicationManager _comManager;
        private static SyncServiceMonitor _svcMonitor;
        private static DocFolderMonitor _docFolderMonitor;
        /// <summary>
        /// Starts as true, matching the initially checked menu item in MainView.
        /// </summary>
        private static bool _autoStartService = true;

        public const string SyncServiceName = "RenmeNiaXE";

        public static bool CanStartService { get => _autoStartService; set => _autoStartService = value; }

        public static void Bootstrap(INotificationIconView view)
        {
            _view = view;
            _dispatcher = new NotifyViewNotificationDispatcher(view);
            _comManager = new CommunicationManager(view);
            // Both monitors come from their own GetInstance, not from new objects created here.
            _svcMonitor = SyncServiceMonitor.GetInstance();
            _docFolderMonitor = DocFolderMonitor.GetInstance();
        }

        public static INotificationIconView GetView()
        {
            return _view;
        }

        public static INotificationDispatcher GetDispatcher()
        {
            return _dispatcher;
        }

        public static CommunicationManager GetCommunicationManager()
        {
            return _comManager;
        }

        public static SyncServiceMonitor GetSyncServiceMonitor()
        {
            return _svcMonitor;
        }

        public static DocFolderMonitor GetDocFolderMonitor()
        {
            return _docFolderMonitor;
        }
    }
}
