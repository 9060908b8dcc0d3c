// Stand-in for the Windows Phone SDK: the screen as the phone shows it and what a finger does on it (used by the
// phone, PhoneStandIn.Phone).
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Input;
using Microsoft.Phone.Controls;
using Microsoft.Phone.Shell;

namespace System.Windows
{
    /// <summary>Addresses: an element's x:Name, else its kind (TextBlock); "Key#k" for the k-th (from 1) of a key on
    /// the screen; "List[i]" for the i-th row of a list, item of a pivot or unnamed child of a named panel (from 0);
    /// "List[i]/Key" inside a row. Only visible elements are on the screen: not collapsed, not in a closed popup or in a
    /// pivot item not selected. The input methods run on the UI thread.</summary>
    internal static class Screen
    {
        /// <summary>A command that does not fit the screen (thrown before any event is raised).</summary>
        internal sealed class InputException : InvalidOperationException
        {
            public InputException(string message) : base(message) { }
        }

        static UIElement _shown;

        /// <summary>A new start of the phone forgets the last app's page, focus and popups.</summary>
        internal static void Reset()
        {
            _shown = null;
            Control.Focused = null;
            Popup.Open.Clear();
        }

        /// <summary>The page is now on the screen: Loaded for each of its elements not loaded yet (and, from now on, for
        /// elements that join it). The focus stays only if it is on this page.</summary>
        internal static void Show(UIElement root)
        {
            _shown = root;
            if (Control.Focused != null && !Within(Control.Focused, root)) Control.Focused = null;
            Load(root as FrameworkElement);
        }

        internal static void Load(FrameworkElement e)
        {
            if (e == null || !IsShown(e)) return;
            if (!e.IsLoaded)
            {
                e.IsLoaded = true;
                e.RaiseLoaded();
            }
            foreach (var kid in e.Kids.ToList()) Load(kid);
        }

        internal static bool IsShown(FrameworkElement e) => Up(e).Any(u => u == _shown || u is Popup { Parent: null, IsOpen: true });

        internal static bool IsVisible(FrameworkElement e) =>
            !Up(e).Any(u => u.Visibility != Visibility.Visible || u is Popup { IsOpen: false } || u.Parent is Pivot pivot && pivot.SelectedItem != u);

        internal static bool IsEnabled(FrameworkElement e) => !Up(e).Any(u => u is Control { IsEnabled: false });

        static bool Within(FrameworkElement e, UIElement root) => Up(e).Any(u => u == root);

        /// <summary>The element and its parents, up to the root.</summary>
        static IEnumerable<FrameworkElement> Up(FrameworkElement e)
        {
            for (; e != null; e = e.Parent as FrameworkElement) yield return e;
        }

        // --- what the screen shows ---

        sealed class Entry
        {
            public string Key, Address, Text;
            public object Target;
            public int Depth;
        }

        /// <summary>One line per visible element that shows something, each starting with its address: open popups
        /// first, list rows with their texts, then the page's app bar buttons and menu items.</summary>
        internal static string Describe(UIElement root)
        {
            var text = new StringBuilder();
            foreach (var e in Walk(root).Where(e => e.Text != null)) text.Append(' ', 2 * e.Depth).Append(e.Address).Append(' ').AppendLine(e.Text);
            if (root is PhoneApplicationPage { ApplicationBar: { IsVisible: true } bar })
            {
                for (int i = 0; i < bar.Buttons.Count; i++) text.AppendLine(BarItem("appbar " + i, bar.Buttons[i]));
                if (bar.IsMenuEnabled) for (int i = 0; i < bar.MenuItems.Count; i++) text.AppendLine(BarItem("appmenu " + i, bar.MenuItems[i]));
            }
            return text.ToString();
        }

        internal static object Find(UIElement root, string address)
        {
            var match = Regex.Match(address.Trim(), @"^(.*)#(\d+)$");
            string key = match.Success ? match.Groups[1].Value : address.Trim();
            int k = match.Success ? int.Parse(match.Groups[2].Value) : 1;
            return Walk(root).Where(e => string.Equals(e.Key, key, StringComparison.OrdinalIgnoreCase)).ElementAtOrDefault(k - 1)?.Target;
        }

        static List<Entry> Walk(UIElement root)
        {
            var entries = new List<Entry>();
            foreach (var popup in Popup.Open.ToList())
                if (popup.Parent == null || Within(popup, root) && IsVisible(popup.Parent as FrameworkElement))
                {
                    entries.Add(new Entry { Key = Name(popup) ?? "Popup", Target = popup, Text = "popup (open)" });
                    Visit(entries, popup.Child as FrameworkElement, null, "", 1, false);
                }
            Visit(entries, root as FrameworkElement, null, "", 0, false);
            foreach (var group in entries.GroupBy(e => e.Key, StringComparer.OrdinalIgnoreCase))
            {
                int k = 1, count = group.Count();
                foreach (var e in group) e.Address = count > 1 ? e.Key + "#" + k++ : e.Key;
            }
            return entries;
        }

        static void Visit(List<Entry> entries, FrameworkElement e, string key, string prefix, int depth, bool inRow)
        {
            if (e == null || e.Visibility != Visibility.Visible || e is Popup) return;
            key ??= prefix + (Name(e) ?? e.GetType().Name);
            bool control = e is ButtonBase || e is ToggleSwitch || e is TextBox || e is PasswordBox || e is Selector;
            entries.Add(new Entry { Key = key, Target = e, Text = inRow && !control ? null : Line(e), Depth = depth });
            if (e is Pivot pivot)
            {
                for (int i = 0; i < pivot.Items.Count; i++) entries.Add(new Entry { Key = key + "[" + i + "]", Target = pivot.Items[i], Depth = depth });
                Visit(entries, pivot.SelectedItem as FrameworkElement, null, prefix, depth, inRow);
            }
            else if (e is ItemsControl list && !(e is ListPicker))
                for (int i = 0; i < list.Rows.Count; i++)
                {
                    var row = list.Rows[i];
                    if (row.Visibility != Visibility.Visible) continue;
                    int at = entries.Count;
                    Visit(entries, row, key + "[" + i + "]", key + "[" + i + "]/", depth + 1, true);
                    entries[at].Text = "row " + string.Join(" ", Texts(row)) + (list is Selector { SelectedIndex: var selected } && selected == i ? " (selected)" : "")
                        + DisabledItems(MenuOf(row));
                }
            else if (!control)
            {
                // Unnamed children of a named panel are Panel[i]; when they are all user controls (repeated views), each
                // is a scope of its own: Panel[i]/Name.
                var kids = e.Kids.ToList();
                bool indexed = e is Panel && Name(e) != null, views = indexed && kids.All(k => k is UserControl && Name(k) == null);
                for (int i = 0; i < kids.Count; i++)
                {
                    string kidKey = indexed && Name(kids[i]) == null && !(kids[i] is ItemsControl) ? key + "[" + i + "]" : null;
                    Visit(entries, kids[i], kidKey, views ? kidKey + "/" : prefix, depth, inRow);
                }
            }
        }

        static string Name(FrameworkElement e) => string.IsNullOrEmpty(e.Name) ? null : e.Name;

        static string Line(FrameworkElement e)
        {
            string line = e switch
            {
                TextBlock t => t.Text.Length > 0 ? "text " + Quote(t.Text) : null,
                TextBox t => "textbox " + Quote(t.Text) + (t.IsReadOnly ? " read-only" : ""),
                PasswordBox p => "password " + Quote(new string('*', p.Password.Length)),
                HyperlinkButton h => "link " + Display(h.Content),
                ToggleButton t => "checkbox " + Display(t.Content) + (t.IsChecked == true ? " [x]" : " [ ]"),
                ButtonBase b => "button " + Display(b.Content),
                ToggleSwitch s => "switch " + Display(s.Header) + (s.IsChecked == true ? " on" : " off"),
                Image { Source: var source } => source?.ToString() is string s ? (s.StartsWith("image ") ? s : "image " + s) : "image (none)",
                ListPicker l => "picker " + Display(l.Header) + ": " + Options(l, row => string.Join(" ", Texts(row))),
                Pivot p => "pivot " + Display(p.Title) + ": " + Options(p, item => Display(((PivotItem)item).Header)),
                ItemsControl l => $"list ({l.Rows.Count} {(l.Rows.Count == 1 ? "row" : "rows")})" + (l.Rows.Select(MenuOf).FirstOrDefault(m => m != null) is ContextMenu menu
                    ? "; row menu: " + string.Join(", ", menu.Items.OfType<MenuItem>().Select(m => Plain(m.Header))) : ""),
                ProgressBar { IsIndeterminate: true } or PerformanceProgressBar { IsIndeterminate: true } => "progress busy",
                ContentControl { Content: not null and not UIElement } c => "content " + Display(c.Content),
                _ => null
            };
            if (line == null || !(e is Control)) return line;
            return line + (IsEnabled(e) ? "" : " disabled") + (e == Control.Focused ? " focused" : "");
        }

        static string Options(Selector list, Func<FrameworkElement, string> text) =>
            string.Join("  ", list.Rows.Select((row, i) => i == list.SelectedIndex ? $"[{i} {text(row)}]" : $"{i} {text(row)}"));

        /// <summary>The texts an element shows (for a row or a button's content).</summary>
        static IEnumerable<string> Texts(FrameworkElement e)
        {
            if (e == null || e.Visibility != Visibility.Visible) return Enumerable.Empty<string>();
            string own = e switch
            {
                TextBlock t => t.Text.Length > 0 ? Quote(t.Text) : null,
                Image i => i.Source?.ToString(),
                TextBox t => Quote(t.Text),
                PasswordBox p => Quote(new string('*', p.Password.Length)),
                ToggleButton t => (t.IsChecked == true ? "[x] " : "[ ] ") + Display(t.Content),
                ContentControl { Content: not null and not UIElement } c => Display(c.Content),
                _ => null
            };
            return own != null ? new[] { own } : e.Kids.SelectMany(Texts);
        }

        static string Display(object content) => content switch
        {
            null => "\"\"",
            string s => Quote(s),
            FrameworkElement e => string.Join(" ", Texts(e)),
            _ => content.ToString()
        };

        static string Plain(object o) => o as string ?? o?.ToString() ?? "";

        static string Quote(string s) => "\"" + s.Replace("\r", "").Replace('\n', ' ') + "\"";

        static string BarItem(string address, object item) =>
            item is ApplicationBarMenuItem m ? address + " " + Quote(m.Text ?? "") + (m.IsEnabled ? "" : " disabled") : address;

        /// <summary>"; menu disabled: A, B" for the shown items of a row's context menu that are disabled; else empty.</summary>
        static string DisabledItems(ContextMenu menu) =>
            menu?.Items.OfType<MenuItem>().Where(m => m.Visibility == Visibility.Visible && !m.IsEnabled).Select(m => Plain(m.Header)).ToList() is { Count: > 0 } off
                ? "; menu disabled: " + string.Join(", ", off) : "";

        static ContextMenu MenuOf(FrameworkElement e) => e.ContextMenu ?? e.Kids.Select(MenuOf).FirstOrDefault(m => m != null);

        // --- what a finger does ---

        /// <summary>Click on an enabled button, link, menu item or app bar item (a check box or switch toggles first);
        /// focus on a text or password box; on any other element MouseLeftButtonUp, and a tap in a list's row selects
        /// that row, on a pivot's item (Pivot[i]) selects that item. Tapping outside the focused control takes its
        /// focus away (app bar items do not).</summary>
        internal static void Tap(object target)
        {
            if (target is ApplicationBarMenuItem item)
            {
                if (item.IsEnabled) item.RaiseClick();
                return;
            }
            var e = (FrameworkElement)target;
            if (!IsEnabled(e)) return;
            if (e is Control control) control.Focus(); else Control.Blur();
            switch (e)
            {
                case MenuItem m: m.RaiseClick(); return;
                case ButtonBase b: b.OnClick(); return;
                case ToggleSwitch s: s.Toggle(); return;
                case PivotItem p when p.Parent is Pivot pivot: pivot.SelectedItem = p; return;
                case TextBox _:
                case PasswordBox _: return;
            }
            for (var row = e; row != null; row = row.Parent as FrameworkElement)
                if (row.Parent is Selector list && !(list is Pivot) && list.Rows.IndexOf(row) is var i && i >= 0)
                {
                    list.SelectedIndex = i;
                    break;
                }
            e.RaiseMouseUp(new MouseButtonEventArgs());
        }

        /// <summary>Focus, then the whole text (TextChanged) or password is replaced by what is typed.</summary>
        internal static void Type(object target, string text)
        {
            switch (target)
            {
                case TextBox box:
                    if (box.IsReadOnly || !box.Focus()) return;
                    box.Text = text;
                    box.KeepBindings();
                    return;
                case PasswordBox box:
                    if (box.Focus()) box.Password = text;
                    return;
                default: throw new InputException("Only a text box or a password box takes typing.");
            }
        }

        internal static void Select(object target, int index)
        {
            if (!(target is Selector list)) throw new InputException("Only a list, list picker or pivot takes a selection.");
            if (index < 0 || index >= list.Items.Count) throw new InputException($"Choose from 0 to {list.Items.Count - 1}.");
            if (IsEnabled(list)) list.SelectedIndex = index;
        }

        /// <summary>The context menu of the row (or of an element in it, or around it): the item with that header, or at
        /// that index; a disabled item is refused.</summary>
        internal static void Menu(object row, string header)
        {
            var e = (FrameworkElement)row;
            var menu = MenuOf(e) ?? Up(e).Select(u => u.ContextMenu).FirstOrDefault(m => m != null)
                ?? throw new InputException("There is no context menu here.");
            var items = menu.Items.OfType<MenuItem>().Where(m => m.Visibility == Visibility.Visible).ToList();
            var item = items.FirstOrDefault(m => string.Equals(Plain(m.Header), header.Trim(), StringComparison.OrdinalIgnoreCase))
                ?? (int.TryParse(header, out int i) && i >= 0 && i < items.Count ? items[i] : null)
                ?? throw new InputException("The menu has: " + string.Join(", ", items.Select(m => Plain(m.Header))));
            if (!item.IsEnabled) throw new InputException(Plain(item.Header) + " is disabled.");
            item.RaiseClick();
        }

        /// <summary>ManipulationStarted, then one ManipulationDelta with the whole horizontal translation.</summary>
        internal static void Drag(object target, double dx)
        {
            var e = (UIElement)target;
            e.RaiseManipulationStarted(new ManipulationStartedEventArgs());
            var delta = new ManipulationDelta { Translation = new Point(dx, 0) };
            e.RaiseManipulationDelta(new ManipulationDeltaEventArgs { CumulativeManipulation = delta });
        }

        internal static void Key(object target, Key key) => ((UIElement)target).RaiseKeyUp(new KeyEventArgs { Key = key });

        internal static void AppBar(PhoneApplicationPage page, int index) => Click(page?.ApplicationBar, bar => bar.Buttons, index, "button");

        internal static void AppMenu(PhoneApplicationPage page, int index) =>
            Click(page?.ApplicationBar is { IsMenuEnabled: true } bar ? bar : null, bar => bar.MenuItems, index, "menu item");

        static void Click(IApplicationBar bar, Func<IApplicationBar, IList> items, int index, string what)
        {
            if (bar == null || !bar.IsVisible || index < 0 || index >= items(bar).Count) throw new InputException($"The app bar has no {what} {index}.");
            if (items(bar)[index] is ApplicationBarMenuItem item && item.IsEnabled) item.RaiseClick();
        }
    }
}
