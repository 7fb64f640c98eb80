// Stand-in for the Xam.Plugin.Media package, which no registry here serves: the desktop host has
// no camera or album, so both answer with the picture file whose path the person running the host
// gives in RENVARIO_CAMERA_FILE (read at each call). With none given (or no such file) the camera
// is not available and taking or picking a photo answers null.
using System;
using System.IO;
using System.Threading.Tasks;
using Plugin.Media.Abstractions;

namespace Plugin.Media
{
    public sealed class CrossMedia
    {
        public static CrossMedia Current { get; } = new CrossMedia();

        CrossMedia()
        {
        }

        public bool IsCameraAvailable => GivenFile() != null;

        public bool IsTakePhotoSupported => GivenFile() != null;

        public Task<MediaFile> TakePhotoAsync(StoreCameraMediaOptions options) => Task.FromResult(Answer());

        public Task<MediaFile> PickPhotoAsync(PickMediaOptions options) => Task.FromResult(Answer());

        static MediaFile Answer()
        {
            var path = GivenFile();
            return path == null ? null : new MediaFile(path);
        }

        static string GivenFile()
        {
            var path = Environment.GetEnvironmentVariable("RENVARIO_CAMERA_FILE");
            return !string.IsNullOrWhiteSpace(path) && File.Exists(path) ? Path.GetFullPath(path) : null;
        }
    }
}
