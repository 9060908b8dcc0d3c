// Stand-in for the Windows Phone SDK: the XAML reader behind Application.LoadComponent, and the .xaml files that the
// app's assemblies embed.
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Data;
using System.Windows.Markup;
using System.Windows.Media;
using System.Windows.Media.Animation;
using System.Windows.Media.Imaging;
using System.Xml.Linq;
using Microsoft.Phone.Shell;

namespace System.Windows
{
    /// <summary>Builds a .xaml element into an object: tags to types (the default namespace: this SDK's
    /// System.Windows.* types; clr-namespace: that namespace in any loaded assembly), attributes to properties or to
    /// handlers of the component, x:Name to FindName, property elements, content to Children/Content/Child/Items.
    /// Attached properties and attributes of unknown properties are ignored, as are {StaticResource} keys not found.</summary>
    internal sealed class Xaml
    {
        internal static readonly XNamespace X = "http://schemas.microsoft.com/winfx/2006/xaml";
        const string Presentation = "http://schemas.microsoft.com/winfx/2006/xaml/presentation";
        static readonly string[] Namespaces = { "System.Windows", "System.Windows.Controls", "System.Windows.Controls.Primitives",
            "System.Windows.Media", "System.Windows.Media.Animation", "System.Windows.Media.Imaging" };
        static readonly object Unset = new object();

        readonly object _component;
        readonly List<object> _scopes;
        readonly Dictionary<string, object> _names = new Dictionary<string, object>();

        Xaml(object component, List<object> scopes) { _component = component; _scopes = scopes; }

        /// <summary>Fills the component (a page, user control or the application) from its .xaml root element.</summary>
        internal static void Load(object component, XElement root)
        {
            var reader = new Xaml(component, new List<object>());
            if (component is FrameworkElement e) e.NameScope = reader._names;
            reader.Fill(component, root);
            (component as FrameworkElement)?.Refresh();
        }

        object Create(XElement x)
        {
            var type = TypeOf(x.Name) ?? throw new XamlParseException($"Unknown element <{x.Name.LocalName}> in {x.Name.NamespaceName}");
            if (type == typeof(DataTemplate)) return Template(x.Elements().FirstOrDefault());
            var o = PhoneStandIn.Phone.Create(type);
            Fill(o, x);
            return o;
        }

        /// <summary>Each row gets its own name scope; events go to the component that loaded the template.</summary>
        DataTemplate Template(XElement root)
        {
            var scopes = _scopes.ToList();
            return new DataTemplate
            {
                Build = () =>
                {
                    var reader = new Xaml(_component, scopes.ToList());
                    var e = (FrameworkElement)reader.Create(root);
                    e.NameScope = reader._names;
                    return e;
                }
            };
        }

        void Fill(object o, XElement x)
        {
            _scopes.Add(o);
            foreach (var a in x.Attributes()) Attribute(o, a);
            foreach (var node in x.Nodes())
                if (node is XElement child && child.Name.LocalName.Contains('.')) PropertyElement(o, child);
                else if (node is XElement element) AddContent(o, Create(element), element);
                else if (node is XText text && text.Value.Trim().Length > 0) AddContent(o, text.Value.Trim(), null);
            _scopes.RemoveAt(_scopes.Count - 1);
        }

        void Attribute(object o, XAttribute a)
        {
            string name = a.Name.LocalName, value = a.Value;
            if (a.IsNamespaceDeclaration) return;
            if (a.Name.Namespace == X || a.Name.Namespace == XNamespace.None && name == "Name")
            {
                if (name == "Name") Register(o, value);
                return;
            }
            // Dotted attributes such as Grid.Row or Canvas.Left are dropped here, so attached
            // layout values never apply, whereas the platform sets them.
            if (a.Name.Namespace != XNamespace.None || name.Contains('.')) return;
            var ev = o.GetType().GetEvent(name);
            if (ev != null)
            {
                ev.AddEventHandler(o, Handler(ev.EventHandlerType, value));
                return;
            }
            var property = Property(o.GetType(), name);
            if (property == null) return;
            if (value.StartsWith("{") && !value.StartsWith("{}"))
            {
                var (kind, arg, named) = Markup(value);
                // Of a binding only Path (or the bare argument), Converter and Source are read;
                // Mode, ConverterParameter, ElementName and the rest are dropped, where the
                // platform applies them.
                if (kind == "Binding")
                {
                    (o as FrameworkElement)?.Bind(property, new Binding(named.GetValueOrDefault("Path") ?? arg)
                    {
                        Converter = Part(named, "Converter") as IValueConverter,
                        Source = Part(named, "Source")
                    });
                    return;
                }
                Set(o, property, Value(value));
            }
            else Set(o, property, value);
        }

        object Part(Dictionary<string, string> named, string key) => named.TryGetValue(key, out var text) && Value(text) is var v && v != Unset ? v : null;

        void Register(object o, string name)
        {
            _names[name] = o;
            if (o is FrameworkElement e) e.Name = name;
        }

        static void Set(object o, PropertyInfo property, object value)
        {
            if (value != Unset && property.CanWrite && Convert(value, property.PropertyType, out var converted)) property.SetValue(o, converted);
        }

        /// <summary>A handler method of the component (any visibility) that fits the event's delegate type.</summary>
        Delegate Handler(Type delegateType, string method)
        {
            for (var t = _component.GetType(); t != null; t = t.BaseType)
                foreach (var m in t.GetMethods(BindingFlags.Instance | BindingFlags.Static | BindingFlags.Public | BindingFlags.NonPublic | BindingFlags.DeclaredOnly))
                    if (m.Name == method && (m.IsStatic ? Delegate.CreateDelegate(delegateType, m, false) : Delegate.CreateDelegate(delegateType, _component, m, false)) is Delegate d)
                        return d;
            throw new XamlParseException($"{_component.GetType().Name} has no handler {method} for {delegateType.Name}");
        }

        /// <summary>Owner.Property: a property of the object (its collection gets the children, else it is set), or an
        /// attached property with a static Owner.SetProperty; any other is ignored.</summary>
        void PropertyElement(object o, XElement x)
        {
            string[] parts = x.Name.LocalName.Split('.');
            var property = Property(o.GetType(), parts[1]);
            if (property == null)
            {
                var setter = TypeOf(x.Name.Namespace + parts[0])?.GetMethod("Set" + parts[1], BindingFlags.Public | BindingFlags.Static);
                if (setter != null) foreach (var child in x.Elements()) setter.Invoke(null, new[] { o, Create(child) });
                return;
            }
            var current = property.GetValue(o);
            foreach (var child in x.Elements())
            {
                var value = Create(child);
                if (current is ResourceDictionary resources) resources[Key(child)] = value;
                else if (current is IList list && !(property.CanWrite && property.PropertyType.IsInstanceOfType(value))) list.Add(value);
                else Set(o, property, value);
            }
        }

        static string Key(XElement x) => (string)x.Attribute(X + "Key") ?? (string)x.Attribute(X + "Name");

        static void AddContent(object o, object child, XElement x)
        {
            switch (o)
            {
                case Panel p: p.Children.Add((UIElement)child); break;
                case ItemsControl i: i.Items.Add(child); break;
                case ContentControl c: c.Content = child; break;
                case UserControl u: u.Content = (UIElement)child; break;
                case Border b: b.Child = (UIElement)child; break;
                case Popup p: p.Child = (UIElement)child; break;
                case TextBlock t: t.Text = child as string; break;
                case ResourceDictionary d: d[Key(x)] = child; break;
                case ApplicationBar bar: bar.Buttons.Add(child); break;
                case Storyboard s: s.Children.Add((Timeline)child); break;
                default: throw new XamlParseException($"<{o.GetType().Name}> takes no content");
            }
        }

        /// <summary>{StaticResource Key} (up the elements being read, then the application's resources), {x:Null},
        /// or the text itself; Unset when a key is not found.</summary>
        object Value(string text)
        {
            if (text == null || !text.StartsWith("{")) return text;
            var (kind, arg, _) = Markup(text);
            if (kind == "Null") return null;
            // Other markup extensions, such as TemplateBinding, give Unset and leave the property
            // as it is; the platform evaluates them.
            if (kind != "StaticResource") return Unset;
            for (int i = _scopes.Count - 1; i >= 0; i--)
            {
                var resources = _scopes[i] switch { FrameworkElement { HasResources: true } e => e.Resources, Application a => a.Resources, ResourceDictionary d => d, _ => null };
                if (resources != null && resources.ContainsKey(arg)) return resources[arg];
            }
            var app = Application.Current?.Resources;
            // A key found nowhere leaves the property untouched, where the platform fails the load
            // with a XamlParseException.
            return app != null && app.ContainsKey(arg) ? app[arg] : Unset;
        }

        /// <summary>"{Kind arg, Name=value, ...}" (values may be nested markup).</summary>
        static (string Kind, string Arg, Dictionary<string, string> Named) Markup(string text)
        {
            text = text.Trim();
            text = text.Substring(1, text.Length - 2).Trim();
            int space = text.IndexOf(' ');
            string kind = space < 0 ? text : text.Substring(0, space), arg = null;
            var named = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            var parts = new List<string>();
            int depth = 0, start = space < 0 ? text.Length : space + 1;
            for (int i = start; i <= text.Length; i++)
                if (i == text.Length || text[i] == ',' && depth == 0) { parts.Add(text.Substring(start, i - start).Trim()); start = i + 1; }
                else depth += text[i] == '{' ? 1 : text[i] == '}' ? -1 : 0;
            foreach (var part in parts.Where(p => p.Length > 0))
            {
                int eq = part.IndexOf('='), brace = part.IndexOf('{');
                if (eq > 0 && (brace < 0 || eq < brace)) named[part.Substring(0, eq).Trim()] = part.Substring(eq + 1).Trim();
                else arg = part;
            }
            return (kind.Substring(kind.IndexOf(':') + 1), arg, named);
        }

        /// <summary>The most derived public instance property of that name.</summary>
        internal static PropertyInfo Property(Type type, string name)
        {
            for (var t = type; t != null; t = t.BaseType)
                if (t.GetProperty(name, BindingFlags.Public | BindingFlags.Instance | BindingFlags.DeclaredOnly) is PropertyInfo p) return p;
            return null;
        }

        /// <summary>A value for a property of the given type: strings are parsed (bool, numbers, enums, Thickness, Uri,
        /// an image address); false when it does not convert.</summary>
        internal static bool Convert(object value, Type type, out object result)
        {
            result = value;
            var plain = Nullable.GetUnderlyingType(type) ?? type;
            if (value == null)
            {
                result = type.IsValueType && plain == type ? Activator.CreateInstance(type) : null;
                return true;
            }
            if (plain.IsInstanceOfType(value)) return true;
            if (plain == typeof(string)) { result = value.ToString(); return true; }
            if (typeof(ImageSource).IsAssignableFrom(plain) && (value is Uri || value is string))
            {
                result = new BitmapImage(value as Uri ?? NewUri((string)value));
                return true;
            }
            if (!(value is string s)) return false;
            try
            {
                if (plain.IsEnum) result = Enum.Parse(plain, s, true);
                else if (plain == typeof(Uri)) result = NewUri(s);
                else if (plain == typeof(double) && s == "Auto") result = double.NaN;
                else if (plain.IsPrimitive) result = System.Convert.ChangeType(s, plain, CultureInfo.InvariantCulture);
                else if (plain == typeof(Thickness))
                {
                    var n = s.Split(',').Select(d => double.Parse(d, CultureInfo.InvariantCulture)).ToArray();
                    result = n.Length == 1 ? new Thickness(n[0]) : n.Length == 2 ? new Thickness(n[0], n[1], n[0], n[1]) : new Thickness(n[0], n[1], n[2], n[3]);
                }
                else return false;
                return true;
            }
            catch (Exception e) when (e is FormatException || e is ArgumentException || e is OverflowException || e is IndexOutOfRangeException) { return false; }
        }

        static Uri NewUri(string s) => new Uri(s, s.StartsWith("/") ? UriKind.Relative : UriKind.RelativeOrAbsolute);

        static Type TypeOf(XName name)
        {
            string ns = name.NamespaceName;
            // Only these six namespaces of this assembly are searched, so default-namespace tags
            // from others, such as Rectangle or Run, throw as unknown here, while the platform
            // maps them too.
            if (ns == Presentation) return Namespaces.Select(n => typeof(Xaml).Assembly.GetType(n + "." + name.LocalName)).FirstOrDefault(t => t != null);
            if (!ns.StartsWith("clr-namespace:")) return null;
            string full = ns.Substring(14).Split(';')[0] + "." + name.LocalName;
            return AppDomain.CurrentDomain.GetAssemblies().Select(a => a.GetType(full)).FirstOrDefault(t => t != null);
        }
    }

    /// <summary>The .xaml files embedded in the app's assemblies, named by their path ("SupportPages/DeletePage.xaml").</summary>
    internal static class XamlResources
    {
        /// <summary>"/Asm;component/Dir/X.xaml" in that assembly, "/Dir/X.xaml" in the application's assembly first, then
        /// in every loaded one; case-insensitive; null when there is none.</summary>
        internal static XDocument Load(string path) => Load(path, out _);

        /// <summary>The type named by the x:Class of that .xaml, or null.</summary>
        internal static Type ClassOf(string path)
        {
            var name = (string)Load(path, out var assembly)?.Root.Attribute(Xaml.X + "Class");
            return name == null ? null : assembly.GetType(name) ?? AppDomain.CurrentDomain.GetAssemblies().Select(a => a.GetType(name)).FirstOrDefault(t => t != null);
        }

        static XDocument Load(string path, out Assembly assembly)
        {
            if (!Find(path, out assembly, out var name)) return null;
            using var stream = assembly.GetManifestResourceStream(name);
            return XDocument.Load(stream);
        }

        static bool Find(string path, out Assembly assembly, out string name)
        {
            path = path.Split('?')[0].Replace('\\', '/').TrimStart('/');
            IEnumerable<Assembly> candidates = AppDomain.CurrentDomain.GetAssemblies().Where(a => !a.IsDynamic);
            int component = path.IndexOf(";component/", StringComparison.OrdinalIgnoreCase);
            if (component >= 0)
            {
                string owner = path.Substring(0, component);
                path = path.Substring(component + 11);
                var named = candidates.Where(a => string.Equals(a.GetName().Name, owner, StringComparison.OrdinalIgnoreCase)).ToList();
                candidates = named.Count > 0 ? named : new[] { TryLoad(owner) };
            }
            else if (Application.Current != null)
                candidates = candidates.OrderBy(a => a == Application.Current.GetType().Assembly ? 0 : 1);
            foreach (var a in candidates.Where(a => a != null))
            {
                name = a.GetManifestResourceNames().FirstOrDefault(n => string.Equals(n, path, StringComparison.OrdinalIgnoreCase));
                if (name == null) continue;
                assembly = a;
                return true;
            }
            assembly = null;
            name = null;
            return false;
        }

        static Assembly TryLoad(string name)
        {
            try { return Assembly.Load(name); }
            catch (IOException) { return null; }
        }
    }
}

namespace System.Windows.Markup
{
    /// <summary>
    /// Carries only a message, with no LineNumber or LinePosition, which the platform's
    /// XamlParseException reports.
    /// </summary>
    public class XamlParseException : Exception
    {
        public XamlParseException(string message) : base(message) { }
    }
}
