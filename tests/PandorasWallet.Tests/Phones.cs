using System;
using System.IO;
using PhoneStandIn;
using SkiaSharp;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace PandorasWallet.Tests
{
    /// <summary>Starts the app on a factory-fresh phone and walks the user through the common first steps.</summary>
    static class Phones
    {
        /// <summary>The phone's isolated store lies in an empty folder of this test run's own.</summary>
        static Phones() => Environment.SetEnvironmentVariable("XDG_DATA_HOME", Directory.CreateTempSubdirectory().FullName);

        public static Phone Fresh(string token = null, string pictures = null) =>
            Phone.Start(typeof(App).Assembly, token, picturesDir: pictures, fresh: true);

        /// <summary>The full name of the shown page's class.</summary>
        public static string PageOf(this Phone phone) => phone.Page.GetType().FullName;

        /// <summary>A real image file of that size, as the phone's photos are, in a new temp folder (or in dir).</summary>
        public static string Image(int w, int h, SKEncodedImageFormat format = SKEncodedImageFormat.Png, string dir = null, string name = "photo")
        {
            var path = Path.Combine(dir ?? Directory.CreateTempSubdirectory("pw-").FullName, name);
            using var bitmap = new SKBitmap(w, h);
            bitmap.Erase(SKColors.Teal);
            using var data = bitmap.Encode(format, 90);
            File.WriteAllBytes(path, data.ToArray());
            return path;
        }

        /// <summary>From the wallet list: new wallet, its name, create.</summary>
        public static void CreateWallet(this Phone phone, string name)
        {
            phone.AppBar(0);
            phone.Type("AccountName", name);
            phone.AppBar(0);
        }

        /// <summary>A fresh phone with one wallet, opened for the first time and given a password: its content shows (with a
        /// token, the page the photo hub asks for).</summary>
        public static Phone WithOpenWallet(string name = "Mine", string password = "my secret phrase", string token = null, string pictures = null)
        {
            var phone = Fresh(token, pictures);
            phone.CreateWallet(name);
            phone.Tap("AccountsList[0]");
            phone.Type("PasswordTextBox", password);
            phone.AppBar(0);
            return phone;
        }
    }
}
