// Stand-in for the Windows Phone SDK: the controls of System.Windows.Controls and its Primitives.
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows.Controls.Primitives;
using System.Windows.Media;
using System.Windows.Threading;

namespace System.Windows.Controls
{
    public enum Orientation { Vertical, Horizontal }

    public class Control : FrameworkElement
    {
        internal static Control Focused;

        public bool IsEnabled { get; set; } = true;
        public Brush Foreground { get; set; }

        /// <summary>Raises LostFocus on the element that had the focus, then GotFocus; false when the control is
        /// hidden, disabled or not on the screen.</summary>
        public bool Focus()
        {
            if (!Screen.IsShown(this) || !Screen.IsVisible(this) || !Screen.IsEnabled(this)) return false;
            if (Focused == this) return true;
            var old = Focused;
            Focused = this;
            old?.RaiseFocus(false);
            RaiseFocus(true);
            return true;
        }

        /// <summary>A tap outside any control: the focused element loses the focus.</summary>
        internal static void Blur()
        {
            var old = Focused;
            Focused = null;
            old?.RaiseFocus(false);
        }
    }

    public class ContentControl : Control
    {
        object _content;
        public object Content { get => _content; set { Orphan(_content); _content = value; Adopt(value); } }
        internal override IEnumerable<FrameworkElement> Kids => One(_content);
    }

    public class UserControl : Control
    {
        UIElement _content;
        public UIElement Content { get => _content; set { Orphan(_content); _content = value; Adopt(value); } }
        internal override IEnumerable<FrameworkElement> Kids => One(_content);
    }

    public sealed class UIElementCollection : Collection<UIElement>
    {
        readonly FrameworkElement _owner;
        internal UIElementCollection(FrameworkElement owner) { _owner = owner; }

        protected override void InsertItem(int index, UIElement item) { base.InsertItem(index, item); _owner.Adopt(item); }
        protected override void SetItem(int index, UIElement item) { FrameworkElement.Orphan(this[index]); base.SetItem(index, item); _owner.Adopt(item); }
        protected override void RemoveItem(int index) { FrameworkElement.Orphan(this[index]); base.RemoveItem(index); }
        protected override void ClearItems() { foreach (var e in this) FrameworkElement.Orphan(e); base.ClearItems(); }
    }

    public class Panel : FrameworkElement
    {
        public Panel() { Children = new UIElementCollection(this); }
        public UIElementCollection Children { get; }
        internal override IEnumerable<FrameworkElement> Kids => Children.OfType<FrameworkElement>();
    }

    public class StackPanel : Panel
    {
        public Orientation Orientation { get; set; }
    }

    public class RowDefinition { }

    /// <summary>Rows are kept but nothing is laid out.</summary>
    public class Grid : Panel
    {
        public Collection<RowDefinition> RowDefinitions { get; } = new Collection<RowDefinition>();
        /// <summary>
        /// This does nothing here, unlike Silverlight, where it sets the Grid.Row attached property
        /// that layout places the element by.
        /// </summary>
        public static void SetRow(FrameworkElement element, int value) { }
    }

    public class Border : FrameworkElement
    {
        UIElement _child;
        public UIElement Child { get => _child; set { Orphan(_child); _child = value; Adopt(value); } }
        internal override IEnumerable<FrameworkElement> Kids => One(_child);
    }

    /// <summary>Nothing is laid out, so there is nothing to scroll; the vertical offset is only kept.</summary>
    public class ScrollViewer : ContentControl
    {
        public double VerticalOffset { get; private set; }
        /// <summary>
        /// This is always 0 here, and a horizontal scroll is ignored; Silverlight reports the width
        /// beyond the viewport and scrolls to the offset.
        /// </summary>
        public double ScrollableWidth => 0;
        public void ScrollToHorizontalOffset(double offset) { }
        public void ScrollToVerticalOffset(double offset) => VerticalOffset = offset;
    }

    public class TextBlock : FrameworkElement
    {
        string _text = "";
        public string Text { get => _text; set => _text = value ?? ""; }
        public Brush Foreground { get; set; }
    }

    public class TextChangedEventArgs : RoutedEventArgs { }

    public delegate void TextChangedEventHandler(object sender, TextChangedEventArgs e);

    /// <summary>Setting another text raises TextChanged at once.</summary>
    public class TextBox : Control
    {
        string _text = "";

        public string Text
        {
            get => _text;
            set
            {
                if ((value ?? "") == _text) return;
                _text = value ?? "";
                SelectionStart = Math.Min(SelectionStart, _text.Length);
                SelectionLength = 0;
                TextChanged?.Invoke(this, new TextChangedEventArgs { OriginalSource = this });
            }
        }

        public bool IsReadOnly { get; set; }
        public int SelectionStart { get; set; }
        public int SelectionLength { get; set; }
        public event TextChangedEventHandler TextChanged;
        public void SelectAll() { SelectionStart = 0; SelectionLength = _text.Length; }
    }

    public class PasswordBox : Control
    {
        string _password = "";

        public string Password { get => _password; set => _password = value ?? ""; }
        /// <summary>
        /// This selects nothing here, unlike Silverlight, where the whole password is selected.
        /// </summary>
        public void SelectAll() { }
    }

    public class Button : ButtonBase { }

    public class HyperlinkButton : ButtonBase { }

    public class CheckBox : ToggleButton { }

    public class Image : FrameworkElement
    {
        public ImageSource Source { get; set; }
    }

    public class ProgressBar : Control
    {
        public bool IsIndeterminate { get; set; }
    }

    public sealed class ItemCollection : Collection<object>
    {
        readonly ItemsControl _owner;
        bool _filling;
        internal ItemCollection(ItemsControl owner) { _owner = owner; }

        /// <summary>
        /// Items can be changed here even while ItemsSource is set; Silverlight throws
        /// InvalidOperationException in that case.
        /// </summary>
        protected override void InsertItem(int index, object item) { base.InsertItem(index, item); Changed(); }
        protected override void SetItem(int index, object item) { base.SetItem(index, item); Changed(); }
        protected override void RemoveItem(int index) { base.RemoveItem(index); Changed(); }
        protected override void ClearItems() { base.ClearItems(); Changed(); }

        void Changed()
        {
            if (!_filling) _owner.ItemsChanged(false);
        }

        /// <summary>A new ItemsSource: its items are read once, now.</summary>
        internal void Fill(IEnumerable source)
        {
            _filling = true;
            Clear();
            if (source != null) foreach (var item in source) Add(item);
            _filling = false;
            _owner.ItemsChanged(true);
        }
    }

    /// <summary>One row per item: the ItemTemplate's elements with DataContext = the item, the item itself when it is
    /// an element, else a TextBlock with its text.</summary>
    public class ItemsControl : Control
    {
        IEnumerable _source;
        DataTemplate _template;
        internal readonly List<FrameworkElement> Rows = new List<FrameworkElement>();

        public ItemsControl() { Items = new ItemCollection(this); }

        public ItemCollection Items { get; }

        public IEnumerable ItemsSource
        {
            get => _source;
            set
            {
                if (ReferenceEquals(value, _source)) return;
                _source = value;
                Items.Fill(value);
            }
        }

        public DataTemplate ItemTemplate { get => _template; set { _template = value; Generate(); } }

        internal override IEnumerable<FrameworkElement> Kids => Rows;

        internal virtual void ItemsChanged(bool reset) => Generate();

        void Generate()
        {
            foreach (var row in Rows) Orphan(row);
            Rows.Clear();
            foreach (var item in Items)
            {
                var row = item as FrameworkElement;
                if (row == null)
                {
                    row = _template?.LoadContent() as FrameworkElement ?? new TextBlock { Text = item?.ToString() };
                    row.DataContext = item;
                }
                Rows.Add(row);
                Adopt(row);
            }
        }
    }

    public class ListBox : Selector { }

    public class SelectionChangedEventArgs : RoutedEventArgs
    {
        public SelectionChangedEventArgs(IList removedItems, IList addedItems) { RemovedItems = removedItems; AddedItems = addedItems; }
        public IList AddedItems { get; }
        public IList RemovedItems { get; }
    }

    public delegate void SelectionChangedEventHandler(object sender, SelectionChangedEventArgs e);
}

namespace System.Windows.Controls.Primitives
{
    public class ButtonBase : ContentControl
    {
        public event RoutedEventHandler Click;
        internal virtual void OnClick() => Click?.Invoke(this, new RoutedEventArgs { OriginalSource = this });
    }

    /// <summary>Changing IsChecked raises Checked or Unchecked; a click toggles it.</summary>
    public class ToggleButton : ButtonBase
    {
        bool? _checked = false;

        public bool? IsChecked
        {
            get => _checked;
            set
            {
                // Setting null raises no event here, while Silverlight raises Indeterminate. A
                // click never gives null either, because there is no IsThreeState.
                if (value == _checked) return;
                _checked = value;
                (value == true ? Checked : value == false ? Unchecked : null)?.Invoke(this, new RoutedEventArgs { OriginalSource = this });
            }
        }

        public event RoutedEventHandler Checked;
        public event RoutedEventHandler Unchecked;

        internal override void OnClick()
        {
            IsChecked = IsChecked != true;
            base.OnClick();
        }
    }

    /// <summary>A selection by index raises SelectionChanged; a new ItemsSource clears the selection.</summary>
    public class Selector : ItemsControl
    {
        int _index = -1;

        public event SelectionChangedEventHandler SelectionChanged;

        public int SelectedIndex { get => _index; set { Validate(value); Select(value, true); } }

        public object SelectedItem
        {
            get => _index >= 0 && _index < Items.Count ? Items[_index] : null;
            set { int index = value == null ? -1 : Items.IndexOf(value); Validate(index); Select(index, true); }
        }

        internal virtual void Validate(int index) { }

        /// <summary>
        /// This throws ArgumentOutOfRangeException for any index below -1 or at or past
        /// Items.Count. With 3 items, 3 throws and -1 clears the selection.
        /// </summary>
        internal void Select(int index, bool raise)
        {
            if (index < -1 || index >= Items.Count) throw new ArgumentOutOfRangeException(nameof(SelectedIndex));
            if (index == _index) return;
            var old = SelectedItem;
            _index = index;
            if (raise) OnSelectionChanged(old, SelectedItem);
        }

        internal virtual void OnSelectionChanged(object old, object now) =>
            SelectionChanged?.Invoke(this, new SelectionChangedEventArgs(old == null ? new object[0] : new[] { old }, now == null ? new object[0] : new[] { now }) { OriginalSource = this });

        internal override void ItemsChanged(bool reset)
        {
            base.ItemsChanged(reset);
            if (reset || _index >= Items.Count) Select(-1, true);
        }
    }

    /// <summary>An open popup shows above the page, also one made in code and never put in a tree.</summary>
    public class Popup : FrameworkElement
    {
        internal static readonly List<Popup> Open = new List<Popup>();
        UIElement _child;
        bool _isOpen;

        public UIElement Child { get => _child; set { Orphan(_child); _child = value; Adopt(value); } }

        public bool IsOpen
        {
            get => _isOpen;
            set
            {
                if (value == _isOpen) return;
                _isOpen = value;
                if (value) Open.Add(this); else Open.Remove(this);
                if (value && Screen.IsShown(this)) Dispatcher.Main.BeginInvoke(() => Screen.Load(_child as FrameworkElement));
            }
        }

        internal override IEnumerable<FrameworkElement> Kids => One(_child);
    }
}
