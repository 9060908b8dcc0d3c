// Stand-in for the Windows Phone SDK: the Pivot, the Toolkit's controls, the application bar and the system tray.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;

namespace Microsoft.Phone.Controls
{
    /// <summary>Shows its selected PivotItem; a change of selection raises SelectionChanged, then LoadingPivotItem.</summary>
    public class Pivot : Selector
    {
        public object Title { get; set; }
        public event EventHandler<PivotItemEventArgs> LoadingPivotItem;

        internal override void ItemsChanged(bool reset)
        {
            base.ItemsChanged(reset);
            if (SelectedIndex == -1 && Items.Count > 0) Select(0, false);
        }

        internal override void OnSelectionChanged(object old, object now)
        {
            base.OnSelectionChanged(old, now);
            if (now is PivotItem item) LoadingPivotItem?.Invoke(this, new PivotItemEventArgs(item));
        }
    }

    public class PivotItem : ContentControl
    {
        public object Header { get; set; }
    }

    public class PivotItemEventArgs : EventArgs
    {
        public PivotItemEventArgs(PivotItem item) { Item = item; }
        public PivotItem Item { get; }
    }

    /// <summary>Always has a selection while it has items; setting none then throws.</summary>
    public class ListPicker : Selector
    {
        public object Header { get; set; }

        internal override void Validate(int index)
        {
            if (index == -1 && Items.Count > 0) throw new InvalidOperationException("SelectedIndex must always be set to a valid value.");
        }

        internal override void ItemsChanged(bool reset)
        {
            base.ItemsChanged(reset);
            if (SelectedIndex == -1 && Items.Count > 0) Select(0, true);
        }
    }

    /// <summary>Changing IsChecked raises Checked or Unchecked; a tap toggles it.</summary>
    public class ToggleSwitch : ContentControl
    {
        bool? _checked = false;

        public object Header { get; set; }

        public bool? IsChecked
        {
            get => _checked;
            set
            {
                if (value == _checked) return;
                // Setting null raises no event in this stub, while the Toolkit's ToggleSwitch
                // raises Indeterminate for it.
                _checked = value;
                (value == true ? Checked : value == false ? Unchecked : null)?.Invoke(this, new RoutedEventArgs { OriginalSource = this });
            }
        }

        public event EventHandler<RoutedEventArgs> Checked;
        public event EventHandler<RoutedEventArgs> Unchecked;

        internal void Toggle() => IsChecked = IsChecked != true;
    }

    public class PerformanceProgressBar : Control
    {
        public bool IsIndeterminate { get; set; }
    }

    /// <summary>Its items are MenuItems; it takes the DataContext of the element it is attached to.</summary>
    public class ContextMenu : ItemsControl { }

    public class MenuItem : Control
    {
        public object Header { get; set; }
        public event RoutedEventHandler Click;
        internal void RaiseClick() => Click?.Invoke(this, new RoutedEventArgs { OriginalSource = this });
    }

    public static class ContextMenuService
    {
        public static void SetContextMenu(DependencyObject element, ContextMenu value)
        {
            if (!(element is FrameworkElement owner)) return;
            owner.ContextMenu = value;
            if (value != null) value.Parent = owner;
        }
    }
}

namespace Microsoft.Phone.Controls.Primitives
{
    /// <summary>Placeholder: the app imports this namespace but takes nothing from it.</summary>
    public static class PrimitivesPlaceholder { }
}

namespace Microsoft.Phone.Shell
{
    public interface IApplicationBar
    {
        bool IsVisible { get; set; }
        bool IsMenuEnabled { get; set; }
        IList Buttons { get; }
        IList MenuItems { get; }
    }

    /// <summary>Its content is its Buttons.</summary>
    public class ApplicationBar : IApplicationBar
    {
        public bool IsVisible { get; set; } = true;
        public bool IsMenuEnabled { get; set; } = true;
        public IList Buttons { get; } = new List<object>();
        public IList MenuItems { get; } = new List<object>();
    }

    public class ApplicationBarMenuItem
    {
        public string Text { get; set; }
        public bool IsEnabled { get; set; } = true;
        public event EventHandler Click;
        internal void RaiseClick() => Click?.Invoke(this, EventArgs.Empty);
    }

    public class ApplicationBarIconButton : ApplicationBarMenuItem
    {
        public Uri IconUri { get; set; }
    }

    public static class SystemTray
    {
        public static bool IsVisible { get; set; } = true;
    }
}
