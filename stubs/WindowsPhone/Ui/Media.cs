// Stand-in for the Windows Phone SDK: input events, brushes and projections, storyboards, bindings and converters.
using System.Collections.Generic;
using System.Globalization;
using System.Reflection;
using System.Windows.Threading;

namespace System.Windows.Input
{
    public enum Key { None = 0, Back = 1, Tab = 2, Enter = 3, Escape = 8, Space = 9 }

    public class KeyEventArgs : RoutedEventArgs
    {
        public Key Key { get; internal set; }
        public bool Handled { get; set; }
    }

    public delegate void KeyEventHandler(object sender, KeyEventArgs e);

    public class MouseButtonEventArgs : RoutedEventArgs
    {
        public bool Handled { get; set; }
    }

    public delegate void MouseButtonEventHandler(object sender, MouseButtonEventArgs e);

    public class ManipulationDelta
    {
        public Point Translation { get; internal set; }
    }

    public class ManipulationStartedEventArgs : RoutedEventArgs
    {
        public bool Handled { get; set; }
    }

    public class ManipulationDeltaEventArgs : RoutedEventArgs
    {
        public ManipulationDelta CumulativeManipulation { get; internal set; }
        public bool Handled { get; set; }
    }
}

namespace System.Windows.Media
{
    public struct Color
    {
        public byte A { get; set; }
        public byte R { get; set; }
        public byte G { get; set; }
        public byte B { get; set; }
        public static Color FromArgb(byte a, byte r, byte g, byte b) => new Color { A = a, R = r, G = g, B = b };
    }

    public class Brush : DependencyObject { }

    public class SolidColorBrush : Brush
    {
        public SolidColorBrush(Color color) { Color = color; }
        public Color Color { get; set; }
    }

    public class Projection : DependencyObject { }

    public class PlaneProjection : Projection
    {
        public double RotationY { get; set; }
    }

    public class Transform : DependencyObject { }

    public class CompositeTransform : Transform { }
}

namespace System.Windows.Media.Animation
{
    public abstract class Timeline : DependencyObject
    {
        public event EventHandler Completed;
        internal void RaiseCompleted() => Completed?.Invoke(this, EventArgs.Empty);
    }

    /// <summary>Nothing is animated: Begin completes at once, raising Completed from the UI thread's queue unless
    /// Stop or another Begin comes first.</summary>
    public sealed class Storyboard : Timeline
    {
        object _run;

        public List<Timeline> Children { get; } = new List<Timeline>();

        public void Begin()
        {
            var run = _run = new object();
            Dispatcher.Main.BeginInvoke(() =>
            {
                if (_run != run) return;
                _run = null;
                RaiseCompleted();
            });
        }

        public void Stop() => _run = null;
    }

    /// <summary>
    /// This stub has no From, To or Duration, unlike the SDK's DoubleAnimation, so nothing set on
    /// it changes what a Storyboard does.
    /// </summary>
    public class DoubleAnimation : Timeline { }
}

namespace System.Windows.Data
{
    public interface IValueConverter
    {
        object Convert(object value, Type targetType, object parameter, CultureInfo culture);
        object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture);
    }

    /// <summary>One-way only: the value at Path (dotted properties) of Source or of the element's DataContext,
    /// through the Converter.</summary>
    public class Binding
    {
        public Binding(string path) { Path = new PropertyPath(path); }

        public PropertyPath Path { get; set; }
        public IValueConverter Converter { get; set; }
        public object Source { get; set; }

        /// <summary>False when the path cannot be followed (no source, a null or missing property on the way).</summary>
        internal bool TryGetValue(object context, Type targetType, out object value)
        {
            value = Source ?? context;
            if (value == null) return false;
            foreach (var name in (Path?.Path ?? "").Split('.', StringSplitOptions.RemoveEmptyEntries | StringSplitOptions.TrimEntries))
            {
                var property = value == null ? null : Xaml.Property(value.GetType(), name);
                // A property with index parameters ends the path as a failure in this stub, so an
                // indexed path such as Items[0] never binds, unlike the SDK's binding paths, which
                // can index.
                if (property == null || property.GetIndexParameters().Length > 0) return false;
                try { value = property.GetValue(value); }
                catch (TargetInvocationException) { return false; }
            }
            // The converter always gets a null parameter, as this stub has no ConverterParameter,
            // unlike the SDK's Binding, which passes its ConverterParameter here.
            if (Converter != null) value = Converter.Convert(value, targetType, null, CultureInfo.CurrentUICulture);
            return true;
        }
    }

    /// <summary>A binding on one property of one element; it is dropped once code sets that property itself.</summary>
    internal sealed class BindingSlot
    {
        readonly PropertyInfo _property;
        readonly Binding _binding;
        object _last;
        bool _applied;

        internal BindingSlot(PropertyInfo property, Binding binding) { _property = property; _binding = binding; }

        internal void Apply(FrameworkElement e)
        {
            if (_applied && !Equals(_property.GetValue(e), _last))
            {
                e.Bindings.Remove(this);
                return;
            }
            if (!_binding.TryGetValue(e.DataContext, _property.PropertyType, out var value)) value = null;
            if (!Xaml.Convert(value, _property.PropertyType, out value)) return;
            _property.SetValue(e, value);
            _last = _property.GetValue(e);
            _applied = true;
        }

        internal void Keep(FrameworkElement e)
        {
            if (_applied) _last = _property.GetValue(e);
        }
    }
}

namespace System.Windows
{
    public sealed class PropertyPath
    {
        public PropertyPath(string path) { Path = path; }
        public string Path { get; }
    }
}
