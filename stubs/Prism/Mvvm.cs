// Stand-in for Prism.Core's Prism.Mvvm (BindableBase, ViewModelLocationProvider): only the members the parts call.
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Runtime.CompilerServices;

namespace Prism.Mvvm
{
    public abstract class BindableBase : INotifyPropertyChanged
    {
        public event PropertyChangedEventHandler PropertyChanged;

        protected virtual bool SetProperty<T>(ref T storage, T value, [CallerMemberName] string propertyName = null)
        {
            if (EqualityComparer<T>.Default.Equals(storage, value)) return false;
            storage = value;
            RaisePropertyChanged(propertyName);
            return true;
        }

        protected virtual bool SetProperty<T>(ref T storage, T value, Action onChanged, [CallerMemberName] string propertyName = null)
        {
            if (!SetProperty(ref storage, value, propertyName)) return false;
            onChanged?.Invoke();
            return true;
        }

        protected void RaisePropertyChanged([CallerMemberName] string propertyName = null)
        {
            OnPropertyChanged(new PropertyChangedEventArgs(propertyName));
        }

        protected virtual void OnPropertyChanged(PropertyChangedEventArgs args)
        {
            PropertyChanged?.Invoke(this, args);
        }
    }

    /// <summary>Maps views to their view models; a view is looked up by its full type name, then by its short name, then by the naming convention.</summary>
    public static class ViewModelLocationProvider
    {
        private static readonly Dictionary<string, Type> _factories = new Dictionary<string, Type>();
        private static Func<Type, object> _defaultViewModelFactory = Activator.CreateInstance;

        public static void SetDefaultViewModelFactory(Func<Type, object> viewModelFactory)
        {
            _defaultViewModelFactory = viewModelFactory;
        }

        public static void Register(string viewTypeName, Type viewModelType)
        {
            lock (_factories) _factories[viewTypeName] = viewModelType;
        }

        public static void Register<TView, TViewModel>()
        {
            Register(typeof(TView).ToString(), typeof(TViewModel));
        }

        public static void AutoWireViewModelChanged(object view, Action<object, object> setDataContextCallback)
        {
            Type viewType = view.GetType();
            Type viewModelType;
            lock (_factories)
            {
                if (!_factories.TryGetValue(viewType.ToString(), out viewModelType))
                    _factories.TryGetValue(viewType.Name, out viewModelType);
            }
            if (viewModelType == null)
            {
                // The default convention: a view's view model is named after it (".Views." becomes ".ViewModels.",
                // then "ViewModel" is appended, or "Model" after a name ending in "View"), in the view's assembly.
                string viewModelName = viewType.FullName.Replace(".Views.", ".ViewModels.");
                viewModelName += viewModelName.EndsWith("View") ? "Model" : "ViewModel";
                viewModelType = viewType.Assembly.GetType(viewModelName);
            }
            if (viewModelType == null) return;
            setDataContextCallback(view, _defaultViewModelFactory(viewModelType));
        }
    }
}
