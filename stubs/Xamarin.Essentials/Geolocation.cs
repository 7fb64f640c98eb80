// Stand-in for Xamarin.Essentials.Geolocation (the served package's netstandard build throws):
// the location is the one the person running the host gives in RENVARIO_LOCATION as
// "latitude,longitude[,altitude]" (read at each call). With none given the last known location
// is null and asking for the location throws FeatureNotEnabledException("not available").
using System;
using System.Globalization;
using System.Threading.Tasks;

namespace Xamarin.Essentials
{
    public static class Geolocation
    {
        public static Task<Location> GetLastKnownLocationAsync() => Task.FromResult(Given());

        public static Task<Location> GetLocationAsync(GeolocationRequest request)
        {
            var location = Given();
            if (location == null)
                throw new FeatureNotEnabledException("not available");
            return Task.FromResult(location);
        }

        static Location Given()
        {
            var given = Environment.GetEnvironmentVariable("RENVARIO_LOCATION");
            if (string.IsNullOrWhiteSpace(given))
                return null;
            var parts = given.Split(',');
            var numbers = new double[parts.Length];
            for (var i = 0; i < parts.Length; i++)
            {
                if (parts.Length > 3 || !double.TryParse(parts[i].Trim(), NumberStyles.Float, CultureInfo.InvariantCulture, out numbers[i]))
                    throw new FormatException("RENVARIO_LOCATION must be latitude,longitude[,altitude]; got: " + given);
            }
            if (parts.Length < 2)
                throw new FormatException("RENVARIO_LOCATION must be latitude,longitude[,altitude]; got: " + given);
            return new Location(numbers[0], numbers[1], parts.Length == 3 ? numbers[2] : (double?)null);
        }
    }

    public class GeolocationRequest
    {
        // A given location has no accuracy to choose, so the requested one is not kept.
        public GeolocationRequest(GeolocationAccuracy accuracy)
        {
        }
    }

    public enum GeolocationAccuracy
    {
        Medium,
    }

    public class Location
    {
        internal Location(double latitude, double longitude, double? altitude)
        {
            Latitude = latitude;
            Longitude = longitude;
            Altitude = altitude;
        }

        public double Latitude { get; }

        public double Longitude { get; }

        public double? Altitude { get; }

        // The person running the host gives the device's own location, not a mock provider's.
        public bool IsFromMockProvider => false;
    }

    public class FeatureNotSupportedException : NotSupportedException
    {
        public FeatureNotSupportedException(string message) : base(message) { }
    }

    public class FeatureNotEnabledException : InvalidOperationException
    {
        public FeatureNotEnabledException(string message) : base(message) { }
    }

    public class PermissionException : UnauthorizedAccessException
    {
        public PermissionException(string message) : base(message) { }
    }
}
