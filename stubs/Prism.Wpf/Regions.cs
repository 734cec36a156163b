// Stand-in for Prism.Wpf's Prism.Regions: a named region is a ContentControl that shows the view registered for its name.
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using Prism.Ioc;

namespace Prism.Regions
{
    public interface IRegionManager
    {
        IRegionManager RegisterViewWithRegion(string regionName, Type viewType);
    }

    public class RegionManager : IRegionManager
    {
        private static readonly Dictionary<string, Func<object>> _views = new Dictionary<string, Func<object>>();
        private readonly IContainerProvider _container;

        public static readonly DependencyProperty RegionNameProperty =
            DependencyProperty.RegisterAttached("RegionName", typeof(string), typeof(RegionManager),
                new PropertyMetadata(null, OnRegionNameChanged));

        public RegionManager(IContainerExtension container)
        {
            _container = container;
        }

        public static string GetRegionName(DependencyObject obj) => (string)obj.GetValue(RegionNameProperty);

        public static void SetRegionName(DependencyObject obj, string value) => obj.SetValue(RegionNameProperty, value);

        public IRegionManager RegisterViewWithRegion(string regionName, Type viewType)
        {
            lock (_views) _views[regionName] = () => _container.Resolve(viewType);
            return this;
        }

        private static void OnRegionNameChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            if (d is ContentControl host && e.NewValue is string name)
                host.Loaded += (s, a) =>
                {
                    Func<object> view;
                    lock (_views) _views.TryGetValue(name, out view);
                    if (view != null && host.Content == null) host.Content = view();
                };
        }
    }
}
