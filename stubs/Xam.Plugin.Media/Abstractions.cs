// Stand-in for the Xam.Plugin.Media package, which no registry here serves: the options the app
// sets and the file it gets back. The options are accepted and not used, since the picture is
// the one the person running the host gives (see CrossMedia).
using System;
using System.IO;

namespace Plugin.Media.Abstractions
{
    public class StoreCameraMediaOptions
    {
        public bool SaveToAlbum { get; set; }

        public string Directory { get; set; }

        public CameraDevice DefaultCamera { get; set; }

        public PhotoSize PhotoSize { get; set; }

        public int CompressionQuality { get; set; }
    }

    public class PickMediaOptions
    {
    }

    public enum CameraDevice
    {
        Rear,
        Front,
    }

    public enum PhotoSize
    {
        Medium,
    }

    public sealed class MediaFile : IDisposable
    {
        internal MediaFile(string path)
        {
            Path = path;
        }

        public string Path { get; }

        // Each call opens a new read stream on the file; the caller owns and closes it.
        public Stream GetStream() => File.OpenRead(Path);

        // The file is the host's own picture: nothing is held open or deleted.
        public void Dispose()
        {
        }
    }
}
