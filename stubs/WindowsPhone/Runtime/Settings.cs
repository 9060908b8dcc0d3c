// Stand-in for the Windows Phone SDK: the app's settings, kept in its isolated store.
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.Serialization;
using System.Xml.Linq;

namespace System.IO.IsolatedStorage
{
    /// <summary>Loaded from the isolated store on first use; written back by Save, and by the phone when the app
    /// is deactivated or closes. One instance for the process; a new phone start makes it load again.</summary>
    public sealed class IsolatedStorageSettings : IDictionary<string, object>
    {
        const string FileName = "__ApplicationSettings";
        readonly Dictionary<string, object> _values = new Dictionary<string, object>();
        bool _loaded;

        IsolatedStorageSettings() { }

        public static IsolatedStorageSettings ApplicationSettings { get; } = new IsolatedStorageSettings();

        IDictionary<string, object> Values
        {
            get
            {
                if (!_loaded) Load();
                return _values;
            }
        }

        void Load()
        {
            _loaded = true;
            using var store = IsolatedStorageFile.GetUserStoreForApplication();
            if (!store.FileExists(FileName)) return;
            using var stream = store.OpenFile(FileName, FileMode.Open, FileAccess.Read);
            foreach (var item in XDocument.Load(stream).Root.Elements())
            {
                var type = (string)item.Attribute("type");
                _values[(string)item.Attribute("key")] = type == null ? null
                    : new DataContractSerializer(Type.GetType(type, true)).ReadObject(item.Elements().First().CreateReader());
            }
        }

        public void Save()
        {
            var root = new XElement("settings");
            foreach (var pair in Values)
            {
                var item = new XElement("item", new XAttribute("key", pair.Key));
                if (pair.Value != null)
                {
                    var value = new XDocument();
                    using (var writer = value.CreateWriter()) new DataContractSerializer(pair.Value.GetType()).WriteObject(writer, pair.Value);
                    item.Add(new XAttribute("type", pair.Value.GetType().AssemblyQualifiedName), value.Root);
                }
                root.Add(item);
            }
            using var store = IsolatedStorageFile.GetUserStoreForApplication();
            using var stream = store.OpenFile(FileName, FileMode.Create);
            root.Save(stream);
        }

        /// <summary>
        /// Not in the SDK class either: it writes the store only once the values have been read, so
        /// settings that were never touched leave the file as it was.
        /// </summary>
        internal static void SaveIfLoaded()
        {
            if (ApplicationSettings._loaded) ApplicationSettings.Save();
        }

        /// <summary>
        /// Not in the SDK class: it drops the values held in memory and marks them unloaded, so the
        /// next access reads the store again, as a newly started process would.
        /// </summary>
        internal static void Reload()
        {
            ApplicationSettings._values.Clear();
            ApplicationSettings._loaded = false;
        }

        public object this[string key] { get => Values[key]; set => Values[key] = value; }
        public ICollection<string> Keys => Values.Keys;
        ICollection<object> IDictionary<string, object>.Values => Values.Values;
        public int Count => Values.Count;
        public bool IsReadOnly => false;
        public void Add(string key, object value) => Values.Add(key, value);
        public void Clear() => Values.Clear();
        public bool ContainsKey(string key) => Values.ContainsKey(key);
        public bool Remove(string key) => Values.Remove(key);
        public bool TryGetValue(string key, out object value) => Values.TryGetValue(key, out value);
        public IEnumerator<KeyValuePair<string, object>> GetEnumerator() => Values.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
        void ICollection<KeyValuePair<string, object>>.Add(KeyValuePair<string, object> item) => Values.Add(item);
        bool ICollection<KeyValuePair<string, object>>.Contains(KeyValuePair<string, object> item) => Values.Contains(item);
        void ICollection<KeyValuePair<string, object>>.CopyTo(KeyValuePair<string, object>[] array, int index) => Values.CopyTo(array, index);
        bool ICollection<KeyValuePair<string, object>>.Remove(KeyValuePair<string, object> item) => Values.Remove(item);
    }
}
