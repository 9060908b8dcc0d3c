// Stand-in for the Windows Phone SDK: launchers and choosers, the Marketplace licence, XNA's picture library.
using System;
using System.IO;

namespace Microsoft.Phone.Tasks
{
    public enum TaskResult { None, OK, Cancel }

    public class TaskEventArgs : EventArgs
    {
        public TaskResult TaskResult { get; internal set; }
        public Exception Error { get; internal set; }
    }

    public class PhotoResult : TaskEventArgs
    {
        public Stream ChosenPhoto { get; internal set; }
    }

    public abstract class ChooserBase<TTaskEventArgs> where TTaskEventArgs : TaskEventArgs
    {
        public event EventHandler<TTaskEventArgs> Completed;
        internal void RaiseCompleted(TTaskEventArgs e) => Completed?.Invoke(this, e);
    }

    /// <summary>Show leaves the page (OnNavigatedFrom); the user then picks a file (`photo FILE`) or cancels,
    /// Completed is raised and the page gets OnNavigatedTo again.</summary>
    public class PhotoChooserTask : ChooserBase<PhotoResult>
    {
        public bool ShowCamera { get; set; }
        public int PixelWidth { get; set; }
        public int PixelHeight { get; set; }
        public void Show() => PhoneStandIn.Phone.OpenPhotoChooser(this);
    }

    public class EmailComposeTask
    {
        public string To { get; set; }
        public string Subject { get; set; }
        public void Show() => PhoneStandIn.Phone.Print($"email: to {To}, subject \"{Subject}\"");
    }

    public class WebBrowserTask
    {
        public string URL { get; set; }
        public void Show() => PhoneStandIn.Phone.Print("browser: " + URL);
    }

    public class PhoneCallTask
    {
        public string PhoneNumber { get; set; }
        public string DisplayName { get; set; }
        public void Show() => PhoneStandIn.Phone.Print($"call: {PhoneNumber} ({DisplayName})");
    }

    public class MarketplaceDetailTask
    {
        public void Show() => PhoneStandIn.Phone.Print("store: page of this app");
    }
}

namespace Microsoft.Phone.Marketplace
{
    /// <summary>The store answers "trial" (unpaid); only a test's own call of SetPaidForTest changes that, until the next Phone.Start.</summary>
    public sealed class LicenseInformation
    {
        static bool _paid;

        public bool IsTrial() => !_paid;

        public static void SetPaidForTest() => _paid = true;

        internal static void Reset() => _paid = false;
    }
}

namespace Microsoft.Xna.Framework.Media
{
    /// <summary>The phone's picture library: the folder PhoneStandIn.Phone.PicturesFolder.</summary>
    public sealed class MediaLibrary : IDisposable
    {
        public Picture GetPictureFromToken(string token) => new Picture(Path.Combine(PhoneStandIn.Phone.PicturesFolder, token));

        public Picture SavePicture(string name, Stream source)
        {
            Directory.CreateDirectory(PhoneStandIn.Phone.PicturesFolder);
            var path = Path.Combine(PhoneStandIn.Phone.PicturesFolder, name);
            using (var file = File.Create(path)) source.CopyTo(file);
            PhoneStandIn.Phone.Print("picture library: saved " + name);
            return new Picture(path);
        }

        public void Dispose() { }
    }

    public sealed class Picture : IDisposable
    {
        readonly string _path;

        internal Picture(string path) { _path = path; }

        public string Name => Path.GetFileName(_path);
        public Stream GetImage() => new MemoryStream(File.ReadAllBytes(_path));
        public void Dispose() { }
    }
}
