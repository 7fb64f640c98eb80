// Stand-in for the Xamarin.Controls.SignaturePad.Forms package, which no registry here serves: no
// touch renderer is rebuilt, so the strokes are the ones the person running the host (or its code)
// sets on Strokes, each a list of points in the pad's coordinates; Strokes hands out a copy of the
// strokes drawn now. GetImageStreamAsync answers null while the pad is blank, else a PNG of the
// strokes drawn in StrokeColor and StrokeWidth.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using Xamarin.Forms;

namespace SignaturePad.Forms
{
    public enum SignatureImageFormat
    {
        Png,
    }

    public class SignaturePadView : ContentView
    {
        const int MaxSide = 4096;

        public static readonly BindableProperty StrokeColorProperty =
            BindableProperty.Create(nameof(StrokeColor), typeof(Color), typeof(SignaturePadView), Color.Black);

        public static readonly BindableProperty StrokeWidthProperty =
            BindableProperty.Create(nameof(StrokeWidth), typeof(float), typeof(SignaturePadView), 2f);

        public Color StrokeColor
        {
            get => (Color)GetValue(StrokeColorProperty);
            set => SetValue(StrokeColorProperty, value);
        }

        public float StrokeWidth
        {
            get => (float)GetValue(StrokeWidthProperty);
            set => SetValue(StrokeWidthProperty, value);
        }

        List<List<Point>> strokes = new List<List<Point>>();

        public IEnumerable<IEnumerable<Point>> Strokes
        {
            get => strokes.Select(s => s.ToList()).ToList();
            set => strokes = (value ?? Enumerable.Empty<IEnumerable<Point>>()).Where(s => s != null).Select(s => s.ToList()).ToList();
        }

        // crop: the image covers only the strokes, else the whole pad.
        // transparent: the background is left transparent, else filled with BackgroundColor (white
        // when none is set).
        public Task<Stream> GetImageStreamAsync(SignatureImageFormat format, bool crop, bool transparent)
        {
            var points = strokes.SelectMany(s => s).ToList();
            if (points.Count == 0)
                return Task.FromResult<Stream>(null);

            var half = Math.Max(StrokeWidth, 1f) / 2.0;
            double left = 0, top = 0, right, bottom;
            if (crop)
            {
                left = Math.Floor(points.Min(p => p.X) - half);
                top = Math.Floor(points.Min(p => p.Y) - half);
                right = Math.Ceiling(points.Max(p => p.X) + half);
                bottom = Math.Ceiling(points.Max(p => p.Y) + half);
            }
            else
            {
                right = Width > 0 ? Width : WidthRequest > 0 ? WidthRequest : Math.Ceiling(points.Max(p => p.X) + half);
                bottom = Height > 0 ? Height : HeightRequest > 0 ? HeightRequest : Math.Ceiling(points.Max(p => p.Y) + half);
            }
            var width = (int)Math.Min(Math.Max(right - left, 1), MaxSide);
            var height = (int)Math.Min(Math.Max(bottom - top, 1), MaxSide);

            var pixels = new byte[width * height * 4];
            if (!transparent)
                Fill(pixels, BackgroundColor == Color.Default ? Color.White : BackgroundColor);
            var ink = Rgba(StrokeColor);
            foreach (var stroke in strokes.Where(s => s.Count > 0))
            {
                Stamp(pixels, width, height, stroke[0].X - left, stroke[0].Y - top, half, ink);
                for (var i = 1; i < stroke.Count; i++)
                {
                    var a = stroke[i - 1];
                    var b = stroke[i];
                    var steps = Math.Max(1, (int)Math.Ceiling(a.Distance(b) * 2));
                    for (var k = 1; k <= steps; k++)
                    {
                        var t = (double)k / steps;
                        Stamp(pixels, width, height, a.X + (b.X - a.X) * t - left, a.Y + (b.Y - a.Y) * t - top, half, ink);
                    }
                }
            }
            return Task.FromResult<Stream>(new MemoryStream(Png.Encode(width, height, pixels)));
        }

        static byte[] Rgba(Color c) => new[]
        {
            (byte)Math.Round(c.R * 255), (byte)Math.Round(c.G * 255), (byte)Math.Round(c.B * 255), (byte)Math.Round(c.A * 255),
        };

        static void Fill(byte[] pixels, Color color)
        {
            var rgba = Rgba(color);
            for (var i = 0; i < pixels.Length; i += 4)
                Buffer.BlockCopy(rgba, 0, pixels, i, 4);
        }

        // Paints a filled disc of the given radius centred on (cx, cy).
        static void Stamp(byte[] pixels, int width, int height, double cx, double cy, double radius, byte[] rgba)
        {
            var x0 = Math.Max(0, (int)Math.Floor(cx - radius));
            var x1 = Math.Min(width - 1, (int)Math.Ceiling(cx + radius));
            var y0 = Math.Max(0, (int)Math.Floor(cy - radius));
            var y1 = Math.Min(height - 1, (int)Math.Ceiling(cy + radius));
            for (var y = y0; y <= y1; y++)
                for (var x = x0; x <= x1; x++)
                {
                    var dx = x + 0.5 - cx;
                    var dy = y + 0.5 - cy;
                    if (dx * dx + dy * dy <= radius * radius)
                        Buffer.BlockCopy(rgba, 0, pixels, (y * width + x) * 4, 4);
                }
        }
    }
}
