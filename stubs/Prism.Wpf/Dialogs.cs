// Stand-in for Prism.Wpf's Prism.Services.Dialogs: only the members the parts call.
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Windows;
using Prism.Ioc;

namespace Prism.Services.Dialogs
{
    public enum ButtonResult
    {
        None,
        OK,
        Cancel
    }

    public interface IDialogParameters
    {
        void Add(string key, object value);

        bool TryGetValue<T>(string key, out T value);
    }

    public class DialogParameters : IDialogParameters
    {
        private readonly Dictionary<string, object> _values = new Dictionary<string, object>();

        public void Add(string key, object value) => _values[key] = value;

        public bool TryGetValue<T>(string key, out T value)
        {
            bool found = _values.TryGetValue(key, out object raw) && raw is T;
            value = found ? (T)raw : default(T);
            return found;
        }
    }

    public interface IDialogResult
    {
        IDialogParameters Parameters { get; }

        ButtonResult Result { get; }
    }

    public class DialogResult : IDialogResult
    {
        public DialogResult(ButtonResult result, IDialogParameters parameters = null)
        {
            Result = result;
            Parameters = parameters ?? new DialogParameters();
        }

        public IDialogParameters Parameters { get; }

        public ButtonResult Result { get; }
    }

    public interface IDialogAware
    {
        string Title { get; }

        event Action<IDialogResult> RequestClose;

        bool CanCloseDialog();

        void OnDialogClosed();

        void OnDialogOpened(IDialogParameters parameters);
    }

    public interface IDialogWindow
    {
        object Content { get; set; }

        object DataContext { get; set; }

        Window Owner { get; set; }

        Style Style { get; set; }

        IDialogResult Result { get; set; }

        event RoutedEventHandler Loaded;

        event EventHandler Closed;

        event CancelEventHandler Closing;

        void Close();

        void Show();

        bool? ShowDialog();
    }

    public interface IDialogService
    {
        void ShowDialog(string name, IDialogParameters parameters, Action<IDialogResult> callback);
    }

    public static class DialogRegistryExtensions
    {
        public static IContainerRegistry RegisterDialog<TView, TViewModel>(this IContainerRegistry registry, string name)
        {
            DialogService.RegisterDialog(name, typeof(TView));
            Mvvm.ViewModelLocationProvider.Register(typeof(TView).ToString(), typeof(TViewModel));
            return registry.Register(typeof(TView), typeof(TView));
        }
    }

    public static class IDialogServiceExtensions
    {
        public static void ShowDialog(this IDialogService dialogService, string name) => dialogService.ShowDialog(name, new DialogParameters(), null);
    }

    /// <summary>Shows the view registered under the dialog's name in the registered IDialogWindow, modally.</summary>
    public class DialogService : IDialogService
    {
        private static readonly Dictionary<string, Type> _dialogs = new Dictionary<string, Type>();
        private readonly IContainerExtension _container;

        public DialogService(IContainerExtension container)
        {
            _container = container;
        }

        internal static void RegisterDialog(string name, Type viewType)
        {
            lock (_dialogs) _dialogs[name] = viewType;
        }

        public void ShowDialog(string name, IDialogParameters parameters, Action<IDialogResult> callback)
        {
            Type viewType;
            lock (_dialogs)
                if (!_dialogs.TryGetValue(name, out viewType))
                    throw new InvalidOperationException($"No dialog is registered under the name '{name}'.");
            var window = (IDialogWindow)_container.Resolve(typeof(IDialogWindow));
            var view = (FrameworkElement)_container.Resolve(viewType);
            var aware = view.DataContext as IDialogAware;
            aware?.OnDialogOpened(parameters);
            if (aware != null) aware.RequestClose += result => { window.Result = result; window.Close(); };
            window.Content = view;
            window.DataContext = aware;
            window.Closed += (s, e) => { aware?.OnDialogClosed(); callback?.Invoke(window.Result ?? new DialogResult(ButtonResult.None)); };
            window.ShowDialog();
        }
    }
}
