// Stand-in for the Windows Phone SDK: the element tree of System.Windows (elements, data context, names, resources).
using System.Collections.Generic;
using System.Linq;
using System.Windows.Data;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Threading;

namespace System.Windows
{
    public class DependencyObject
    {
        public Dispatcher Dispatcher => Dispatcher.Main;
    }

    public enum Visibility { Visible, Collapsed }

    public struct Thickness
    {
        public Thickness(double uniform) : this(uniform, uniform, uniform, uniform) { }
        public Thickness(double left, double top, double right, double bottom) { Left = left; Top = top; Right = right; Bottom = bottom; }
        public double Left { get; set; }
        public double Top { get; set; }
        public double Right { get; set; }
        public double Bottom { get; set; }
    }

    public struct Size
    {
        public Size(double width, double height) { Width = width; Height = height; }
        public double Width { get; set; }
        public double Height { get; set; }
    }

    public struct Point
    {
        public Point(double x, double y) { X = x; Y = y; }
        public double X { get; set; }
        public double Y { get; set; }
    }

    public class RoutedEventArgs : EventArgs
    {
        public object OriginalSource { get; internal set; }
    }

    public delegate void RoutedEventHandler(object sender, RoutedEventArgs e);

    /// <summary>A missing key reads as null, as on the phone.</summary>
    public class ResourceDictionary : Dictionary<object, object>
    {
        public new object this[object key] { get => TryGetValue(key, out var v) ? v : null; set => base[key] = value; }
    }

    /// <summary>Made by the XAML reader; each LoadContent builds a new copy of the template's elements.</summary>
    public class DataTemplate : DependencyObject
    {
        internal Func<FrameworkElement> Build;
        public DependencyObject LoadContent() => Build?.Invoke();
    }

    /// <summary>Input events are routed: they bubble from the element up its parents until one marks them handled.</summary>
    public class UIElement : DependencyObject
    {
        public Visibility Visibility { get; set; }
        public double Opacity { get; set; } = 1;
        public Projection Projection { get; set; }
        public event MouseButtonEventHandler MouseLeftButtonUp;
        public event KeyEventHandler KeyUp;
        public event RoutedEventHandler GotFocus;
        public event RoutedEventHandler LostFocus;
        public event EventHandler<ManipulationStartedEventArgs> ManipulationStarted;
        public event EventHandler<ManipulationDeltaEventArgs> ManipulationDelta;

        public void UpdateLayout() { }

        internal void RaiseMouseUp(MouseButtonEventArgs e) => Bubble(e, u => { u.MouseLeftButtonUp?.Invoke(u, e); return e.Handled; });
        internal void RaiseKeyUp(KeyEventArgs e) => Bubble(e, u => { u.KeyUp?.Invoke(u, e); return e.Handled; });
        internal void RaiseFocus(bool got) => Bubble(new RoutedEventArgs(), (u, e) => (got ? u.GotFocus : u.LostFocus)?.Invoke(u, e));
        internal void RaiseManipulationStarted(ManipulationStartedEventArgs e) => Bubble(e, u => { u.ManipulationStarted?.Invoke(u, e); return e.Handled; });
        internal void RaiseManipulationDelta(ManipulationDeltaEventArgs e) => Bubble(e, u => { u.ManipulationDelta?.Invoke(u, e); return e.Handled; });

        void Bubble(RoutedEventArgs e, Action<UIElement, RoutedEventArgs> raise) => Bubble(e, u => { raise(u, e); return false; });

        void Bubble(RoutedEventArgs e, Func<UIElement, bool> raise)
        {
            e.OriginalSource = this;
            for (UIElement u = this; u != null && !raise(u); u = (u as FrameworkElement)?.Parent as UIElement) { }
        }
    }

    /// <summary>DataContext is inherited from the parent unless set here; bindings are evaluated again whenever the
    /// context of the element changes or it joins a parent. A property set by code drops its binding.</summary>
    public class FrameworkElement : UIElement
    {
        object _dataContext;
        bool _hasDataContext;
        ResourceDictionary _resources;
        internal Binding DataContextBinding;
        internal List<BindingSlot> Bindings;
        internal Dictionary<string, object> NameScope;
        internal Microsoft.Phone.Controls.ContextMenu ContextMenu;
        internal bool IsLoaded;

        public string Name { get; set; }
        public object Tag { get; set; }
        public double Width { get; set; } = double.NaN;
        public double Height { get; set; } = double.NaN;
        public Thickness Margin { get; set; }
        public DependencyObject Parent { get; internal set; }
        public ResourceDictionary Resources { get => _resources ??= new ResourceDictionary(); set => _resources = value; }
        internal bool HasResources => _resources != null;
        public event RoutedEventHandler Loaded;

        public object DataContext
        {
            get
            {
                object inherited = (Parent as FrameworkElement)?.DataContext;
                if (DataContextBinding != null) return DataContextBinding.TryGetValue(inherited, typeof(object), out var v) ? v : null;
                return _hasDataContext ? _dataContext : inherited;
            }
            set
            {
                if (_hasDataContext && ReferenceEquals(_dataContext, value)) return;
                _dataContext = value;
                _hasDataContext = true;
                DataContextBinding = null;
                Refresh();
            }
        }

        /// <summary>Looks the name up in the name scope of the component (page, user control or template row) this
        /// element belongs to.</summary>
        public object FindName(string name)
        {
            for (var e = this; e != null; e = e.Parent as FrameworkElement)
                if (e.NameScope != null) return e.NameScope.TryGetValue(name, out var o) ? o : null;
            return null;
        }

        internal virtual IEnumerable<FrameworkElement> Kids => Enumerable.Empty<FrameworkElement>();

        internal static IEnumerable<FrameworkElement> One(object o) => o is FrameworkElement e ? new[] { e } : Enumerable.Empty<FrameworkElement>();

        internal void RaiseLoaded() => Loaded?.Invoke(this, new RoutedEventArgs { OriginalSource = this });

        /// <summary>The child joins this element: its bindings take the new context; in a shown tree it gets Loaded.</summary>
        internal void Adopt(object child)
        {
            if (!(child is FrameworkElement e)) return;
            e.Parent = this;
            e.Refresh();
            if (Screen.IsShown(this)) Dispatcher.Main.BeginInvoke(() => Screen.Load(e));
        }

        internal static void Orphan(object child)
        {
            if (child is FrameworkElement e) e.Parent = null;
        }

        internal void Bind(Reflection.PropertyInfo property, Binding binding)
        {
            if (property.Name == nameof(DataContext)) DataContextBinding = binding;
            else (Bindings ??= new List<BindingSlot>()).Add(new BindingSlot(property, binding));
        }

        /// <summary>Evaluates the bindings here and below, down to the elements that have a context of their own.</summary>
        internal void Refresh()
        {
            if (Bindings != null) foreach (var slot in Bindings.ToArray()) slot.Apply(this);
            foreach (var kid in Kids.Append(ContextMenu).Where(k => k != null).ToList()) if (!kid._hasDataContext) kid.Refresh();
        }

        /// <summary>The user changed a bound value (typing): the bindings stay.</summary>
        internal void KeepBindings() => Bindings?.ForEach(slot => slot.Keep(this));
    }
}

namespace System.Windows.Documents
{
    /// <summary>Placeholder: the app imports this namespace but takes nothing from it.</summary>
    public static class DocumentsPlaceholder { }
}

namespace System.Windows.Ink
{
    /// <summary>Placeholder: the app imports this namespace but takes nothing from it.</summary>
    public static class InkPlaceholder { }
}

namespace System.Windows.Resources
{
    /// <summary>Placeholder: the app imports this namespace but takes nothing from it.</summary>
    public static class ResourcesPlaceholder { }
}
