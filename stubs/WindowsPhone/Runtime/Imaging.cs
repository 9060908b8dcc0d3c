// Stand-in for the Windows Phone SDK: image sources; nothing is drawn, SkiaSharp decodes for size and pixels.
using System.IO;
using SkiaSharp;

namespace System.Windows.Media
{
    public abstract class ImageSource { }
}

namespace System.Windows.Media.Imaging
{
    public enum BitmapCreateOptions { None = 0, DelayCreation = 2, IgnoreImageCache = 8, BackgroundCreation = 16 }

    public abstract class BitmapSource : ImageSource
    {
        internal int[] Argb = new int[0];

        public int PixelWidth { get; private protected set; }
        public int PixelHeight { get; private protected set; }

        /// <summary>Reads the stream to its end and decodes it.</summary>
        public void SetSource(Stream streamSource)
        {
            var data = new MemoryStream();
            streamSource.CopyTo(data);
            using var bitmap = SKBitmap.Decode(data.ToArray()) ?? throw new IOException("The image cannot be decoded.");
            PixelWidth = bitmap.Width;
            PixelHeight = bitmap.Height;
            Argb = Array.ConvertAll(bitmap.Pixels, c => (int)(uint)c);
        }

        public override string ToString() => $"image {PixelWidth}x{PixelHeight}";
    }

    /// <summary>Keeps its address (no art is shipped) or decodes what SetSource reads.</summary>
    public sealed class BitmapImage : BitmapSource
    {
        public BitmapImage() { }
        public BitmapImage(Uri uriSource) { UriSource = uriSource; }

        public Uri UriSource { get; set; }
        public BitmapCreateOptions CreateOptions { get; set; }

        public override string ToString() => UriSource?.OriginalString ?? base.ToString();
    }

    /// <summary>Pixels are ARGB ints, copied from the source; shown as the source it was copied from.</summary>
    public class WriteableBitmap : BitmapSource
    {
        readonly string _from;

        public WriteableBitmap(BitmapSource source)
        {
            PixelWidth = source.PixelWidth;
            PixelHeight = source.PixelHeight;
            Argb = (int[])source.Argb.Clone();
            _from = source.ToString();
        }

        public WriteableBitmap(int pixelWidth, int pixelHeight)
        {
            PixelWidth = pixelWidth;
            PixelHeight = pixelHeight;
            Argb = new int[pixelWidth * pixelHeight];
        }

        public int[] Pixels => Argb;

        public void Invalidate() { }

        public override string ToString() => _from ?? base.ToString();
    }
}
